/*
 * Applies one member, chosen at random by weight from the weighted set's members that apply; it
 * applies when any weighted member applies.
 */
using PNML;
using PNMLModifiers.Collections;
using PNMLProperties;

namespace PNMLModifiers
{
    public class PNMLWeightedRandomModifier : PNMLCompositeModifier
    {
        /// <summary>
        /// Candidates come only from this set, which SetWeight fills, not from the constructor's
        /// member list.
        /// </summary>
        PNMLIModifierWeightedSet _weightedMembers = new PNMLIModifierWeightedSet();

        public PNMLWeightedRandomModifier(IPNMLModifier[] members) : base(members)
        {
        }

        public override void Apply(IPNMLSelection sel) {
            var alternatives = new PNMLIModifierWeightedSet();
            // Applicable members are copied with their weights into a fresh set, so the random
            // pick ranges over applicable ones only.
            foreach (IPNMLModifier m in _weightedMembers)
                if (m.Applies(sel)) alternatives.SetWeight(m, _weightedMembers.Weight(m));
            // Nothing is applied when no weighted member applies.
            if (alternatives.IsEmpty()) return;
            IPNMLModifier anOne = alternatives.Any(rndGen);
            anOne.Apply(sel);
        }


        public override bool Applies(IPNMLSelectionRO sel) {
            foreach (IPNMLModifier m in _weightedMembers) if (m.Applies(sel)) return true;
            return false;
        }

        public double Weight(IPNMLModifier m) {
            return _weightedMembers.Weight(m);
        }

        public void SetWeight(IPNMLModifier m, double w) {
            _weightedMembers.SetWeight(m, w);
        }
    }

}
