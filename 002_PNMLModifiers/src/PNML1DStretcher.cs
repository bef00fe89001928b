/*
 * Pushes the rest of the net away from a selection along one axis until nothing overlaps the
 * selection's margined bounding box. Applies and Apply share shiftAside, which only reports
 * whether a shift is needed when reallyDoIt is false. The neighbours on each side of the
 * selection's center move as one block, so their own layout is kept.
 */
using System;
using System.Drawing;
using PNML;
using PNMLUtilities;

namespace PNMLModifiers {
	public class PNML1DStretcher:PNMLHVAdjustment {
		private bool m_compact;
		public PNML1DStretcher(bool vertically,bool compact):base(vertically) {m_compact=compact;}
		public override bool Applies(IPNMLSelectionRO sel) {
			return shiftAside(sel,false);
		}
		public override void Apply(IPNMLSelection sel) {
			shiftAside(sel,true);
		}
		private bool shiftAside(IPNMLSelectionRO sel,bool reallyDoIt) {
			if(!sel.HasPosition){return false;}
			Rectangle bbox=sel.BoundingBoxMargined;
			if(vertically) {
				IPNMLSelectionRO rest;
				// In compact mode only elements inside the selection's horizontal band, as
				// filtered by LeftOf and RightOf, are pushed; otherwise every other element is.
				if(m_compact){
					rest=(sel.Net.ContentAsSelection).LeftOf(bbox.Right).RightOf(bbox.Left).Except(sel);
				}else{
					rest=(sel.Net.ContentAsSelection).Except(sel);
				}
				bool moved=false;
				IPNMLSelection upper=rest.Above(sel.Center.Y);
				if(upper.HasPosition){
					// Min with 0 keeps only real overlap: bbox.Top 100 and an upper bottom of 120
					// give up -20, which lifts the upper block by 20; with no overlap it is 0 and
					// nothing moves.
					int up=System.Math.Min(0,bbox.Top -upper.BoundingBox.Bottom);
					if(up!=0){
						moved=true;
						if(reallyDoIt){upper.Offset(new Point(0,up));}
					}
				}
				// upper and lower split rest at the center, so each element moves at most once.
				IPNMLSelection lower=rest.Except(upper);
				if(lower.HasPosition){
					int down=System.Math.Max(0,bbox.Bottom -lower.BoundingBox.Top);
					if(down!=0){
						moved=true;
						if(reallyDoIt){lower.Offset(new Point(0,down));}
					}
				}
				return moved;
			}else{
				IPNMLSelectionRO rest;
				if(m_compact){
					rest=(sel.Net.ContentAsSelection).Above(bbox.Bottom).Below(bbox.Top).Except(sel);
				}else{
					rest=(sel.Net.ContentAsSelection).Except(sel);
				}
				bool moved=false;
				IPNMLSelection left=rest.LeftOf(sel.Center.X);
				if(left.HasPosition){
					int l=System.Math.Min(0,bbox.Left-left.BoundingBox.Right);
					if(l!=0){
						moved=true;
						if(reallyDoIt){left.Offset(new Point(l,0));}
					}
				}
				IPNMLSelection right=rest.Except(left);
				if(right.HasPosition){
					int r=System.Math.Max(0,bbox.Right-right.BoundingBox.Left);
					if(r!=0){
						moved=true;
						if(reallyDoIt){right.Offset(new Point(r,0));}
					}
				}
				return moved;
			}
		}
	}
}
