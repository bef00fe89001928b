/*
 * Puts one token on each selected place that has no input arcs and an empty marking, by running a
 * per-element token setter over a separate selection of just those places.
 */
using System;

using PNML;
using PNML.Collections;

namespace PNMLModifiers
{
    public class PNMLAddInitialMarking : PNMLModifier
    {
        public override bool Applies(IPNMLSelectionRO sel)
        {
            return sel.Places.Count() > 0;
        }

        public override void Apply(IPNMLSelection sel)
        {
            // A separate selection leaves the caller's selection unchanged.
            IPNMLSelection newSel = new PNMLSelection(sel.Net);
            foreach (PNMLPlace p in sel.Places)
                if (p.InputArcs.IsEmpty() && p.Marking.IsEmpty)
                    newSel.Add(p);
                
            IPNMLModifier pmod =
                new PNMLEachElementModifier(new PNMLSetNrOfTokens(1));
            pmod.Apply(newSel);
        }
    }
}
