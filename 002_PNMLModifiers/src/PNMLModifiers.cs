using System;
using System.Collections.Generic;

using PNML;
using PNML.Collections;

namespace PNMLModifiers
{
    /// <summary>
    /// Groups the selected nodes into a new page; needs at least one process node in the selection.
    /// </summary>
    public class PNMLChangeToSubnet : PNMLModifier
    {

        public override bool Applies(IPNMLSelectionRO sel)
        {
            foreach (PNMLNode n in sel.Nodes)
                if (n is PNMLProcess)
                    return true;

            return false; // no pages found at all, not applicable
        }

        public override void Apply(IPNMLSelection sel)
        {
            if (sel.Net == null)
                return; // done.

            // A place or reference place stays in the group only if every adjacent subnet and
            // transition is selected as well; otherwise it stays outside.
            foreach (PNMLNode n in sel.Nodes.Clone())
            {
                if (n is PNMLRefOrPlace)
                {
                    PNMLRefOrPlace ropn = (PNMLRefOrPlace)n;
                    foreach (PNMLPage adjacentPage in ropn.AdjacentSubnets)
                        if (!sel.Contains(adjacentPage))
                        {
                            sel.Remove(n);
                            break;
                        }

                    foreach (PNMLTransition adjacentTransition in ropn.AdjacentTransitions)
                        if (!sel.Contains(adjacentTransition))
                        {
                            sel.Remove(n);
                            break;
                        }
                }
            }

            // potential problem: invisible arc to/from page is "gone" if page is deleted-and-replaced.

            // PNML arcs still need to be preserved
            foreach (PNMLNetElement e in sel.Clone())
                if(e is PNMLArc) {
                    PNMLArc arc = (PNMLArc)e;
                    // remove unless arc hangs in both ends
                    if(! sel.Contains(arc.sourceNode) || ! sel.Contains(arc.targetNode))
                        sel.Remove(arc);
                }

            // In the following we may destroy/reinsert places and arcs, so do not use sel anymore for editing.
            IPNMLSelection asGroup = new PNMLSelection(sel.Net);
            // quickly select all nodes and arcs involved and their net, then
            // make them a subnet in sel's net.
            asGroup.AddRange(sel);
            PNMLProcess singleContent = null;
            int countProc = 0;
            foreach (PNMLNode n in sel.Nodes)
            {
                if (n is PNMLProcess)
                {
                    ++countProc;
                    if (singleContent == null)
                        singleContent = (PNMLProcess)n;
                    // All arcs of selected process nodes and their far ends join the group, so the
                    // subnet copy keeps the connections to outside nodes.
                    foreach (PNMLArc arc in n.ConnectingArcsWithVirtual)
                    {
                        asGroup.Add(arc);
                        asGroup.Add(arc.sourceNode);
                        asGroup.Add(arc.targetNode);
                    } // make all arcs part of the selection so as to preserve the net (incoming arcs to nodes turned into ref nodes); also incoming nodes themselves!
                } // if
            } // foreach (PNMLNode n in sel.Nodes)

            PNMLPage subnet =
                new PNMLPage(asGroup.Center, PNMLNode.DefaultSize, sel.Net);
            // With exactly one process selected, the page takes over its position, name and
            // description.
            if (countProc == 1)
            {
                subnet.Center = singleContent.Center;
                subnet.Name = singleContent.Name;
                subnet.Description = singleContent.Description;
            }

            IPNMLNetElementBijection subnetOf = subnet.net.CopyFrom(asGroup);

            foreach (PNMLNode n in asGroup.Nodes)
                if (n is PNMLRefOrPlace)
                {
                    PNMLRefOrPlace rop = (PNMLRefOrPlace)n;
                    // Outside places, and reference places, become reference places inside the
                    // subnet pointing back at the original place, so the outer net keeps it.
                    if (rop is PNMLReferencePlace || ! sel.Contains(rop))
                    {
                    PNMLRefOrPlace subnetElem = (PNMLRefOrPlace)subnetOf.Of(rop);
                    PNMLReferencePlace newRef = new PNMLReferencePlace(
                        subnetElem.Center, PNMLRefOrPlace.DefaultSize, rop,
                        subnetElem.Container);

                    PNMLMergeNodes.Swallow(newRef, subnetElem);

                    // transfer old arcs from "the real thing" to the new surrogate
                    // NB: adds new arcs to the subnet's net now.
                    foreach (PNMLArc a in newRef.ConnectingArcsWithVirtual)
                        newRef.Arc.SupportPoints = a.SupportPoints.Clone();
                    }
                } // if

            // Originals are deleted after copying; only the new page is left selected.
            foreach (PNMLNetElement e in sel)
                // only subnet node connections will remain, if any.
                e.Delete(); // removes arcs and nodes but not labels if they become used by other nodes.
            sel.Clear();
            sel.Add(subnet);
        }
    }

    public class PNMLIntermediatePlaceConnector : PNMLModifier
    {
        /// <summary>
        /// Intermediate places are non-store places with both input and output arcs.
        /// </summary>
        static private IPNMLPlacesRO intermediates(IPNMLSelectionRO sel)
        {
            PNMLPlaces intermediates = new PNMLPlaces();
            foreach (PNMLPlace p in sel.Places)
                if (!p.IsStore && !p.InputArcs.IsEmpty() && !p.OutputArcs.IsEmpty())
                    intermediates.Add(p);
            return intermediates;
        }

        public override bool Applies(IPNMLSelectionRO sel)
        {
            return !intermediates(sel).IsEmpty();
        }

        public override void Apply(IPNMLSelection sel)
        {
            //Add arc between two intermediate places
            PNMLPlace p1 = intermediates(sel).Any(rndGen);
            PNMLPlace p2 = intermediates(sel).Any(rndGen);
            sel.Add(p1);
            sel.Add(p2);
            sel.Add(PNML.Connecting.Connect(p1, p2, "inflow").Arcs.One);
        }
    }

    public class PNMLBiflowControlModifier : PNMLModifier
    {
        private IPNMLModifier _bi2oppositeModifier = new PNMLBiflowToOppositeModifier();
        private IPNMLModifier _opposite2biModifier = new PNMLCombineToBiflow();
        private bool _biflowsAllowed = true;
        private bool _oppositeFlowsAllowed = true;

        public bool BiflowsAllowed
        {
            get { return _biflowsAllowed; }
            set { _biflowsAllowed = value; }
        }
        public bool OppositeFlowsAllowed
        {
            get { return _oppositeFlowsAllowed; }
            set { _oppositeFlowsAllowed = value; }
        }

        /// <summary>
        /// Applicable only when exactly one of the two flow kinds is disallowed and its converter
        /// applies; with both disallowed it never applies.
        /// </summary>
        public override bool Applies(IPNMLSelectionRO sel)
        {
            if (_biflowsAllowed && _oppositeFlowsAllowed)
                return false; // anything goes...

            if (!_biflowsAllowed && _oppositeFlowsAllowed)
                return _bi2oppositeModifier.Applies(sel);
            if (_biflowsAllowed && !_oppositeFlowsAllowed)
                return _opposite2biModifier.Applies(sel);
            return false;
        }

        public override void Apply(IPNMLSelection sel)
        {
            if (_biflowsAllowed && _oppositeFlowsAllowed)
                return; // anything goes

            // When bi-flows are disallowed they are always split into opposite flows, even if
            // opposite flows are disallowed too.
            if (!_biflowsAllowed)
            {
                _bi2oppositeModifier.Apply(sel);
                return;
            }
            // only opposite-flows are disallowed: combine them into bi-flows.
            _opposite2biModifier.Apply(sel);
        }
    }
}
