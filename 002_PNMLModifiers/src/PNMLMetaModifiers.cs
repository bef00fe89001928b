using System;
using System.Collections.Generic;
using System.Resources;
using PNML;
using PNML.Collections;
using PNMLProperties;


namespace PNMLModifiers
{
    /// <summary>
    /// Tests on a primary modifier (which may produce undesirable ones
    /// as a side effect) and then applies the real modifier.
    /// </summary>
    public class PNMLTestedOnPrimaryModifier : PNMLOnPrimaryModifier
    {
        public PNMLTestedOnPrimaryModifier(IPNMLModifier m,
            PNMLNetElementProvider primarySelector)
            : base(m, primarySelector)
        { }

        public override void Apply(IPNMLSelection sel)
        {
            // Applies the wrapped modifier directly; the primary-element test only takes part in
            // deciding applicability.
            modifier.Apply(sel);
        }
    }


    /// <summary>
    /// Applies every applicable member once, but only while the property holds for the selection at
    /// the start.
    /// </summary>
    public class PNMLIfPropertyHolds : PNMLCompositeModifier
    {
        private IPNMLProperty _property;

        public PNMLIfPropertyHolds(IPNMLProperty prop,
            params IPNMLModifier[] members)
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

            return false; // no successful member was found.
        }

        public override void Apply(IPNMLSelection sel)
        {
            // apply each member that is applicable

            if (Applies(sel))
                foreach (IPNMLModifier m in Members)
                    if (m.Applies(sel))
                        m.Apply(sel);
        }
    }


    public class PNMLEachElementModifier : PNMLModifier
    {
        private PNMLElementModifier _elemModifier;

        public PNMLEachElementModifier(PNMLElementModifier elemModifier)
        { _elemModifier = elemModifier; }

        public override bool Applies(IPNMLSelectionRO sel)
        {
            foreach (PNMLNetElement e in sel)
                if (_elemModifier.Applies(e))
                    return true;

            return false; // no applicable element was found.
        }

        /// <summary>
        /// Applies the element modifier to every element for which it applies; elements it rejects
        /// are skipped.
        /// </summary>
        public override void Apply(IPNMLSelection sel)
        {
            foreach (PNMLNetElement e in sel)
                if (_elemModifier.Applies(e))
                    _elemModifier.Apply(e);
        }
    }

    public class PNMLAddedOrOriginal : PNMLModifier
    {
        private IPNMLModifier modifier;

        public PNMLAddedOrOriginal(IPNMLModifier m)
        {
            modifier = m;
        }

        public override bool Applies(IPNMLSelectionRO sel)
        {
            return modifier.Applies(sel);
        }

        public override void Apply(IPNMLSelection sel)
        {
            // The wrapped modifier works on a copy so that anything it adds can be told apart from
            // the original elements.
            IPNMLSelection added = sel.Clone();
            modifier.Apply(added);

            foreach (PNMLNetElement old in sel) // remove old from "added"
                added.Remove(old);

            // If nothing new was added the original selection is left as it was; otherwise it is
            // replaced by only the added elements.
            if (!added.IsEmpty())
            {
                sel.Clear(); // because attempt to "replace the selection"...
                sel.AddRange(added);
            }
        }
    }

    public class PNMLAddedAndOriginal : PNMLWrapperModifier
    {
        public PNMLAddedAndOriginal(IPNMLModifier member)
            : base(member)
        {
        }

        public override void Apply(IPNMLSelection sel)
        {
            PNMLNet net = sel.Net;
            // Kept so that original elements that still exist after the member ran can be put back
            // into the selection.
            IPNMLSelection original = sel.Clone();

            base.Apply(sel);

            // after member modifier re-use the old content that still exists as part of the new selection.
            // (this does make a difference if a deep copy has been made)
            // NB: this is not a modification of the (copy's) net!
            IPNMLSelection all = net.ContentAsSelection;
            // Elements deleted by the member are not in the net any more and are therefore not
            // re-added.
            foreach (PNMLNetElement e in original)
                if (all.Contains(e))
                    sel.Add(e);
        }
    }
}
