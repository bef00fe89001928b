/*
 * Runs another primary-selector modifier with the primary element taken out of the selection,
 * using that modifier's own Primary as the selector. Apply removes the primary from the caller's
 * selection itself, so it stays deselected afterwards.
 */
using PNML;

namespace PNMLModifiers {
    public class PNMLWithDeselectedPrimaryModifier:PNMLModifierWithPrimarySelector {
        private IPNMLModifier _modifier;
        public PNMLWithDeselectedPrimaryModifier(PNMLModifierWithPrimarySelector m):base(m.Primary) {_modifier=m;}
        public override bool Applies(IPNMLSelectionRO sel) {
            IPNMLSelection sel2=sel.Clone();sel2.Remove(Primary());
            return _modifier.Applies(sel2);
        }
        public override void Apply(IPNMLSelection sel) {
            if(!Applies(sel)){return;}
            sel.Remove(Primary());_modifier.Apply(sel);
        }
    }
}
