/*
 * Chains the member modifiers, each working on the selection the previous one left, and stops at
 * the first member that does not apply.
 */
using PNML;
using PNMLModifiers;

namespace PNMLModifiers {
	public class PNMLConditionalAndModifier:PNMLCompositeModifier {
		public PNMLConditionalAndModifier(IPNMLModifier[] members):base(members){}
		public override bool Applies(IPNMLSelectionRO sel) {
			// Only the first member is asked; with no members the result is false.
			foreach(IPNMLModifier m in Members){return m.Applies(sel);}
			return false;
		}
		public override void Apply(IPNMLSelection sel) {
			foreach(IPNMLModifier m in Members) {
				if(!m.Applies(sel)){return;}
				m.Apply(sel);
			}
		}
	}
}
