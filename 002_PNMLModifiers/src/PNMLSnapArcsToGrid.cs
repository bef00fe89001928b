/*
 * Moves arc support points, those of virtual arcs included, onto the grid. In check mode it
 * returns true at the first point that would move; Apply snaps every point and reports whether any
 * moved.
 */
using System;
using System.Drawing;
using PNML;
using PNML.Collections;

namespace PNMLModifiers {
	public class PNMLSnapArcsToGrid:PNMLGridBasedModifier {
		public PNMLSnapArcsToGrid(GridProvider g):base(g){}
		public override bool Applies(IPNMLSelectionRO sel) {
			return _snapArcsToGrid(sel,false);
		}
		public override void Apply(IPNMLSelection sel) {
			_snapArcsToGrid(sel,true);
		}
		private bool _snapArcsToGrid(IPNMLSelectionRO sel,bool reallyDoIt) {
			bool r=false;
			foreach(PNMLArc a in sel.ArcsWithVirtual) {
				for(int i=1;i <=a.SupportPoints.Count(); i++) {
					Point p=a.SupportPoints[i];
					Point q=Grid.Snapped(p);
					if(!q.Equals(p)){
						if(!reallyDoIt){return true;}
						r=true;a.SupportPoints[i]=q;
					}
				}
			}
			return r;
		}
	}
}
