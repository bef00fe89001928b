/*
 * For each selected transition or place-like node, runs a connector built on the node that
 * current() returns. It keeps the connector's results but deletes the arcs that point into that
 * node. The selection is then replaced by the kept results.
 */
using System.Collections.Generic;
using PNML;
using PNML.Collections;

namespace PNMLModifiers
{
    public class PNMLExtendWithDuals : PNMLModifier
    {
        /// <summary>
        /// Static and shared by every instance. Apply sets it before each connector run so
        /// current() hands the connector that node.
        /// </summary>
        private static PNMLNetElement s_current;

        private static PNMLNetElement current() {
            return s_current;
        }

        private IPNMLModifier _connector = new PNMLAddedOrOriginal(new PNMLConnectHere(current));

        public override bool Applies(IPNMLSelectionRO sel) {
            foreach (PNMLNode n in sel.Nodes) {
                if (n is PNMLTransition || n is PNMLRefOrPlace) return true;
            }
            return false;
        }

        public override void Apply(IPNMLSelection sel) {
            IPNMLSelection res = new PNMLSelection( sel.Net );
            foreach (PNMLNode n in sel.Nodes)
            { 
                if (!(n is PNMLTransition || n is PNMLRefOrPlace)) continue;
                s_current = n;
                foreach (PNMLNetElement me in _connector.Execute(new PNMLSelection(n)))
                {
                    PNMLArc arc = me as PNMLArc;
                    if (arc != null) {
                        // Arcs ending at n are deleted rather than kept, so only arcs leaving n
                        // and other produced elements remain.
                        if (arc.targetNode == n) arc.Delete();
                        else res.Add(arc);
                    } else res.Add(me);
                }
            }
            // Originally selected elements are dropped unless the connector returned them.
            sel.Clear();
            sel.AddRange(res);
        }
    }
}
