/*
 * Runs the wrapped modifier on each selected element alone, as a one-element selection; it applies
 * when the wrapped one applies to any such singleton.
 */
using PNML;
using PNML.Collections;

namespace PNMLModifiers
{
    public class PNMLEachElementAsSelModifier : PNMLWrapperModifier
    {
        public PNMLEachElementAsSelModifier(IPNMLModifier modifier) : base(modifier) {
        }

        public override bool Applies(IPNMLSelectionRO sel) {
            PNMLSelection s1 = new PNMLSelection(sel.Net);
            foreach (PNMLNetElement ne in sel) {
                s1.Add(ne);
                if (BaseModifier.Applies(s1)) return true;
                s1.Clear();
            }
            return false;
        }

        public override void Apply(IPNMLSelection sel) {
            PNMLSelection s1 = new PNMLSelection(sel.Net);
            foreach (PNMLNetElement ne in sel.Clone()) {
                s1.Add(ne);
                if (BaseModifier.Applies(s1)) BaseModifier.Apply(s1);
                // Each element is replaced by whatever its singleton selection holds afterwards.
                // That is the element itself when the wrapped modifier does not apply, or whatever
                // the modifier left behind.
                sel.Remove(ne);
                sel.AddRange(s1);
                s1.Clear();
            }
        }
    }
}
