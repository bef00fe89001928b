/*
 * Runs only the first member that applies to the selection. Applies reports whether any member
 * does, and when none does, Apply changes nothing.
 */
using PNML;
using PNMLModifiers;

namespace PNMLModifiers {
	public class PNMLConditionalOrModifier:PNMLCompositeModifier {
		public PNMLConditionalOrModifier(IPNMLModifier[] members):base(members){}
		public override bool Applies(IPNMLSelectionRO sel) {
			foreach(IPNMLModifier m in Members){if(m.Applies(sel)){return true;}}
			return false;
		}
		public override void Apply(IPNMLSelection sel) {
			foreach(IPNMLModifier m in Members) {
				if(m.Applies(sel)){m.Apply(sel);return;}
			}
		}
	}
}
