/*
 * Modifiers that move a selection clear of the nodes around it, repeat member modifiers while a
 * property or their own applicability holds, and run a modifier only on an empty net. The
 * composite loops share one pattern: test applicability, apply each member whose Applies is true,
 * then test again, so they end only once members change the selection enough to stop applying.
 */
using System.Drawing;
using System;

using PNML;
using PNML.Collections;
using PNMLProperties;

using Number = System.UInt32;

namespace PNMLModifiers
{
    public class PNMLUnOverlapWithRest : PNMLModifier
    {
        /// <summary>
        /// Check whether the transformation is applicable for the given selection.
        /// </summary>
        /// <returns>if applicable.</returns>
        public override bool Applies(IPNMLSelectionRO sel)
        {
            return shiftToAvoidOverlap(sel, false);
        }
        public override void Apply(IPNMLSelection sel)
        {
            shiftToAvoidOverlap(sel, true);
        }
        /// <summary>
        /// Serves both Applies and Apply: with reallyDoIt false it only reports whether a shift is
        /// needed. The shift is accumulated node by node, each call getting the previous result so
        /// later nodes can push it further; hollow nodes are ignored on both sides.
        /// </summary>
        private static bool shiftToAvoidOverlap(
            IPNMLSelectionRO sel, bool reallyDoIt )
        {
            PNMLNet net = sel.Net;
            if (net == null)
                return false;
            PNMLNodes nonSelected = new PNMLNodes();
            foreach (PNMLNode n in net.Nodes)
                if (!n.IsHollow && !sel.Contains(n))
                    nonSelected.Add(n);
            Point shift = new Point(0, 0);
            foreach (PNMLNode n in sel.Nodes)
                if(! n.IsHollow)
                    shift =
                        n.ShiftFurtherDownRightRequiredToAvoidMoreThanHalfOverlapping(
                        nonSelected, shift);

            // A shift of (0,0) means no selected node needs to move, so nothing is offset.
            if (shift.IsEmpty)
                return false; // no change

            // Every element of the selection, not only nodes, moves by the same offset, so the
            // selection moves as a whole.
            if (reallyDoIt)
                foreach (PNMLNetElement n in sel)
                    n.Offset(shift.X, shift.Y);

            return true;
        }
    }

    public class PNMLWhilePropertyHolds : PNMLCompositeModifier
    {
        private IPNMLProperty _property;

        public PNMLWhilePropertyHolds(IPNMLProperty prop, params IPNMLModifier[] members)
            : base(members)
        {
            _property = prop;
        }

        public override bool Applies(IPNMLSelectionRO sel)
        {
            if (!_property.Applies(sel))
                return false;

            foreach (IPNMLModifier m in Members)
                if (m.Applies(sel))
                    return true;

            return false; // no successfull member was found.
        }

        /// <summary>
        /// Each pass applies every member still applicable, rechecking before each one since an
        /// earlier member may have changed the selection; passes repeat until the property fails or
        /// no member applies.
        /// </summary>
        public override void Apply(IPNMLSelection sel)
        {

            // while possible:
            // apply each member that is applicable

            while (Applies(sel))
                foreach (IPNMLModifier m in Members)
                    if (m.Applies(sel))
                        m.Apply(sel);
        }
    }

    public class PNMLInitialModifier : PNMLSelConditionalModifier
    {
        private static bool netIsEmpty(IPNMLSelectionRO sel)
        {
            // A selection with no net counts as empty, the same as a net without content.
            return sel.Net == null || sel.Net.IsEmpty;
        }

        public PNMLInitialModifier(IPNMLModifier m)
            : base(m, netIsEmpty)
        { }
    }

    /// <summary>
    /// Applies the given members in order until none is applicable.
    /// Can be used to keep applying a set of incremental updates, e.g. for 1D tidying.
    /// </summary>
    public class PNMLFixedPointModifier : PNMLCompositeModifier
    {

        public PNMLFixedPointModifier(params IPNMLModifier[] members)
            :base(members)
        {
        }

        public override bool Applies(IPNMLSelectionRO sel)
        {
            // Only the first member decides, as the loop returns on its first iteration; with no
            // members the result is false.
            foreach (IPNMLModifier m in Members) // decided by the first member
                return m.Applies(sel);
            return false;
        }

        public override void Apply(IPNMLSelection sel)
        {
            // Passes repeat while the first member applies, but the whole iteration stops as soon
            // as any member does not apply; e.g. with members A and B, if B no longer applies
            // after A, Apply returns after that single A.
            while (Applies(sel))
                foreach (IPNMLModifier m in Members)
                    if (m.Applies(sel))
                        m.Apply(sel);
                    else
                        return; // failed to apply--abort fixed point iteration.
       }
    }
}
