/*
 * Snaps the bounds of selected non-comment nodes to the grid, then carries along the arc points
 * next to each moved node. Hollow nodes snap at where, with Whole replaced by Midpoints; other
 * nodes snap whole. Nothing happens when the grid size or the snap distance is empty.
 */
using System;
using System.Drawing;
using PNML;
using PNML.Collections;
using Drawing;
using Drawing.HitTesting;

namespace PNMLModifiers {
	public class PNMLSnapNodesToGrid:PNMLGridBasedModifier {
		private RectangleHitProvider _where;
		/// <summary>
		/// A null provider means Whole.
		/// </summary>
		private RectangleHit where {get {if(_where==null){return RectangleHit.Whole;} else {return _where();}}}
		public PNMLSnapNodesToGrid(GridProvider g,RectangleHitProvider where):base(g){_where=where;
		}
		public override bool Applies(IPNMLSelectionRO sel) {
			return _snapNodesToGrid(sel,false);
		}
		public override void Apply(IPNMLSelection sel) {
			_snapNodesToGrid(sel,true);
		}
		private bool _snapNodesToGrid(IPNMLSelectionRO sel,bool reallyDoIt) {
			bool r=false;
			Size gs=Grid.Size;
			if(gs.IsEmpty){return r;}
			if(Grid.SnapDistance.IsEmpty){return r;}
			foreach(PNMLNode n in sel.Nodes){
				if(!(n is PNMLComment)){
					if(n.IsHollow){
						if(where==RectangleHit.Whole) {r=_snapNodeToGrid(n,sel,RectangleHit.Midpoints,reallyDoIt);
						}else{r=_snapNodeToGrid(n,sel,where,reallyDoIt);}
					}else{r=_snapNodeToGrid(n,sel,RectangleHit.Whole,reallyDoIt);}
				}if(r && !reallyDoIt){return true;}
			}
			return r;
		}
		private bool _snapNodeToGrid(PNMLNode node,IPNMLSelectionRO sel, RectangleHit where,bool reallyDoIt) {
			bool r=false;
			Rectangle s=Grid.Snapped(node.Bounds,where);
			if(s.Equals(node.Bounds)==true){return false;}
			if(!reallyDoIt){return true;}else{r=true;}
			Point c=new RectangleByC(s).Center;
			// d must be taken while cX and cY still give the old center. A center moving from
			// (103,47) to (100,50) gives d of (-3,3), which shifts each adjacent arc point before
			// that point is snapped.
			Point d=new Point(c.X-node.cX,c.Y-node.cY);
			node.Bounds=s;
			foreach(PNMLArc a in node.ConnectingArcs){
				// Only arcs that have support points and are themselves selected are adjusted.
				if(a.SupportPoints.Count()>0 && sel.Contains(a)){
					if(a.sourceNode==node){
						if(a.SupportPoints.Count()==1 && sel.Contains(a.targetNode)){
							// do nothing!
						}else{
							Point s2=a.SourceAdjacentPoint;s2.Offset(d.X,d.Y);
							a.SourceAdjacentPoint=Grid.Snapped(s2);
						}
					}
					if(a.targetNode==node){
						if(a.SupportPoints.Count()==1 && sel.Contains(a.sourceNode)){
							// do nothing!
						}else{
							Point t2=a.TargetAdjacentPoint;t2.Offset(d.X,d.Y);
							a.TargetAdjacentPoint=Grid.Snapped(t2);
						}
					}
				}
			}
			return r;
		}
	}
}
