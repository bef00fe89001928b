/*
 * Adds to the selection each arc that joins a selected node to a different selected node. Applies
 * reports whether at least one such arc is still outside the selection.
 */
using PNML;
using PNML.Collections;

namespace PNMLModifiers
{
    /// <summary>
    /// Extends the selection with arcs that join two selected nodes.
    /// </summary>
    public class PNMLAddArcsBetween : PNMLModifier
    {
        public override bool Applies(IPNMLSelectionRO sel) {
            foreach (PNMLNode n in sel.Nodes)
                foreach (PNMLArc un in n.ConnectingArcs)
            {
                // Checking both ends means n can be either the source or the target. The n !=
                // other test skips n's own end, so a self-loop arc is not added.
                foreach (PNMLNode other in new PNMLNode[] {un.sourceNode,un.targetNode} )
                    if (n != other && sel.Contains(other) && !sel.Contains(un)) return true;
            }
            return false;
        }

        public override void Apply(IPNMLSelection sel) {
            foreach (PNMLNode n in sel.Nodes)
                foreach (PNMLArc connArc in n.ConnectingArcs)
                {
                    foreach (PNMLNode other in new PNMLNode[] {connArc.sourceNode,connArc.targetNode} )
                        if (n != other && sel.Contains(other)) sel.Add(connArc);
                }
        }
    }
}
