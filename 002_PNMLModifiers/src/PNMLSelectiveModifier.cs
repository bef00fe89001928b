/*
 * Runs the wrapped modifier only on the selected elements that meet the criterion, through a
 * filtered observable selection whose later changes are forwarded to the real selection.
 */
using System.Collections.Generic;
using PNML;
using PNML.Collections;
using PNMLProperties;

namespace PNMLModifiers
{
    public class PNMLSelectiveModifier : PNMLModifier
    {
        private IPNMLModifier modifier;
        private PNMLNetElementPredicate criterion;
        
        public PNMLSelectiveModifier( IPNMLModifier m, PNMLNetElementPredicate crit ) 
        {
            modifier = m;
            criterion = crit;
        }

        public override bool Applies(IPNMLSelectionRO sel) {
            return modifier.Applies(sel.OnlyRW(criterion));
        }

        public override void Apply(IPNMLSelection sel) {
            if (!Applies(sel)) return;
            PNMLObservableSelection filtered = new PNMLObservableSelection(sel.Net);
            filtered.AddRange(sel.OnlyRW(criterion));
            // Handlers are attached after the initial AddRange, so filling the filtered copy does
            // not re-add elements to sel. Later adds, removes and clears by the wrapped modifier
            // reach sel, with a clear forwarded as RemoveRange rather than Clear.
            filtered.Adding += new PNMLObservableSelection.AddingEventHandler(sel.Add);
            filtered.Removing += new PNMLObservableSelection.RemovingEventHandler(sel.Remove);
            filtered.Clearing += new PNMLObservableSelection.ClearingEventHandler(sel.RemoveRange);
            modifier.Apply(filtered);
        }
    }
}
