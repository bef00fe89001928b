/*
 * Guards a modifier with a selection predicate: Applies needs both the predicate and the wrapped
 * modifier to agree, while Apply checks only the predicate before it delegates.
 */
using PNML;

namespace PNMLModifiers {
	public class PNMLSelConditionalModifier:PNMLModifier {
		private IPNMLModifier modifier;
		private PNMLSelectionPredicate criterion;
		public PNMLSelConditionalModifier(IPNMLModifier m,PNMLSelectionPredicate crit):base() {modifier=m;criterion=crit;}
		public override bool Applies(IPNMLSelectionRO sel) {
			return criterion(sel) && modifier.Applies(sel);
		}
		public override void Apply(IPNMLSelection sel) {
			if(criterion(sel)){modifier.Apply(sel);}
		}
	}
}
