/*
 * Copies the selection into its own net, then replaces each selected element with its copy, found
 * through the copy map; it applies only when a node is selected.
 */
using PNML;

namespace PNMLModifiers
{
    public class PNMLDuplicate : PNMLModifier
    {
        public override bool Applies(IPNMLSelectionRO sel) {
            return !sel.Nodes.IsEmpty();
        }

        public override void Apply(IPNMLSelection sel) {
            var copies = sel.Net.CopyFrom(sel);
            var originalSel = sel.Clone();
			foreach (PNMLNetElement e in originalSel) {
                sel.Add(copies.Of(e));
            }
            sel.RemoveRange(originalSel);
        }
    }
}
