/*
 * Shifts selected non-hollow nodes down and right so they overlap other selected ones by at most
 * half, visiting them sorted by center X then Y. Applies returns true at the first node needing a
 * shift. Apply shifts each such node once, in that order, so later nodes see earlier moves.
 */
using System;
using System.Drawing;
using PNML;
using PNML.Collections;

namespace PNMLModifiers
{
    public class PNMLUnOverlapWithin : PNMLModifier
    {
        /// <summary>
        /// Static so the static shiftToAvoidOverlap can use it; each constructor call replaces it
        /// with an equal sorter.
        /// </summary>
        static PNMLNodeSorter _nodesByCxThenCy;

        public PNMLUnOverlapWithin() {
            _nodesByCxThenCy = new PNMLNodeSorter(cXThencY);
        }

        public override bool Applies(IPNMLSelectionRO sel) {
            return shiftToAvoidOverlap(sel, false);
        }

        public override void Apply(IPNMLSelection sel) {
            shiftToAvoidOverlap(sel, true);
        }

        static private int cXThencY(PNMLNode n1, PNMLNode n2) {
            int cmp = n1.cX.CompareTo(n2.cX);
            if (cmp == 0) cmp = n1.cY.CompareTo(n2.cY);
            return cmp;
        }

		static private bool shiftToAvoidOverlap(IPNMLSelectionRO sel, bool reallyDoIt)
		{
			// A selection without a position has nothing to shift and reports false.
			if (!sel.HasPosition) return false;
			PNMLNodes intersectedLPNs = new PNMLNodes();
			foreach (PNMLNode ln in sel.Nodes)
				if (!ln.IsHollow) intersectedLPNs.Add(ln);
			bool overlapRemoved = false;
			foreach (PNMLNode n in _nodesByCxThenCy.Sorted(intersectedLPNs))
			{
				Point shift = n.ShiftFurtherDownRightRequiredToAvoidMoreThanHalfOverlapping(intersectedLPNs, Point.Empty);
				if (!shift.IsEmpty)
					if (reallyDoIt)
					{
						n.Offset(shift.X, shift.Y);
						overlapRemoved = true;
					}
					else return true;
			}
			return overlapRemoved;
		}
        
    }
}
