/*
 * Applies the members in order, each only if it applies to the selection as earlier members left
 * it. The whole applies if any member applies to the start.
 */
using PNML;
using PNMLProperties;

namespace PNMLModifiers
{
    public class PNMLSequentialModifier : PNMLCompositeModifier
    {
        public PNMLSequentialModifier(IPNMLModifier[] members) : base(members) {}

        public override bool Applies(IPNMLSelectionRO sel) {
			foreach (IPNMLModifier m in Members) if (m.Applies(sel)) return true;
			return false;
		}

		public override void Apply(IPNMLSelection sel) {
			foreach (IPNMLModifier m in Members)
				if (m.Applies(sel)) m.Apply(sel);
		}
    }
}
