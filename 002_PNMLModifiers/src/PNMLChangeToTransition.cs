/*
 * Replaces each selected page either by a single transition or by its own content moved into the
 * containing net. Apply walks a copy of the selection, drops each page and its attached arcs from
 * it, then calls flatten or ConvertedToTransition, both of which delete the page, and puts the
 * result back in the selection. flatten copies the page's inner net into the container, merges
 * each reference place's copy into the outer place it refers to, and recenters and stretches the
 * copied elements around the page's old center.
 */
using System;
using System.Collections.Generic;

using PNML;
using PNML.Collections;

using Number = System.UInt32;

namespace PNMLModifiers
{
    public class PNMLChangeToTransition : PNMLModifier
    {
        /// <summary>
        /// One instance shared by all objects of this class, applied by flatten to the elements
        /// copied out of a page.
        /// </summary>
        private static IPNMLModifier flatten_shifter = new PNML1DStretcher(true, false);

        private bool _keepContent; // if true, move the page's content into the containing net; otherwise replace the page by a transition

        public PNMLChangeToTransition(bool keepContent)
        {
            _keepContent = keepContent;
        }

        /// <summary>
        /// Returns the copies placed in the page's container, leaving out the copies of reference
        /// places, which are merged into the places they refer to.
        /// </summary>
        private static IPNMLSelection flatten(PNMLPage page)
        {
            IPNMLSelection newSel_other;

            IPNMLSelection contentSel = page.net.ContentAsSelection;
            // Maps each element of the page's inner net to its copy in the container; entries
            // whose copy is null or lies outside the container are skipped below.
            IPNMLNetElementBijection blupFrom = page.Container.CopyFrom(contentSel);

            PNMLReferencePlaces refPlacesToRemove = new PNMLReferencePlaces();

            newSel_other = new PNMLSelection(page.Container);

            foreach (PNMLNetElement newNE in blupFrom.Domain)
            {
                PNMLNetElement addNE = blupFrom.Of(newNE);

                if (addNE != null && addNE.Container == page.Container)
                {
                    // The original reference place is recorded, not its copy, so the loop below
                    // can reach both refPlace.Ref and the copy through the mapping.
                    if (newNE is PNMLReferencePlace)
                        refPlacesToRemove.Add((PNMLReferencePlace)newNE);
                    else
                        newSel_other.Add(addNE);
                }

            }

            #region Need to resolve references - turn ref places into normal places
            foreach (PNMLReferencePlace refPlace in refPlacesToRemove)
            {
                PNMLRefOrPlace dat = (PNMLRefOrPlace)blupFrom.Of(refPlace);
                { // delete all subnet arcs from this place.
                    // Arcs touching the copy are taken out of the result before the copy is merged
                    // away.
                    foreach (PNMLArc conn in dat.ConnectingArcsWithVirtual)
                    {
                        newSel_other.Remove(conn);
                    } // foreach connecting
                }



                if (dat is PNMLPlace)
                    ((PNMLPlace)dat).MyPlace.Marking.Clear();

                // The outer place the reference pointed to absorbs the copy, after the copy's own
                // tokens were cleared above.
                PNMLMergeNodes.Swallow(refPlace.Ref, dat);

            } // foreach refPlace
            #endregion

            page.Delete(); // now delete the original page (with its contents, some of which are yet preserved)
            // Setting the selection's center moves the copied elements onto the spot the page
            // occupied, then the shifter spreads them.
            newSel_other.Center = page.Center;
            flatten_shifter.Apply(newSel_other);
            return newSel_other;
        }


        public override bool Applies(IPNMLSelectionRO sel)
        {
            foreach(object o in sel)
                if (o is PNMLPage) 
                    return true;
            return false; // no pages found at all, not applicable
        }


        /// <summary>
        /// Builds a transition at the page's position and size whose timing and cost values are
        /// sums over every transition in the page's net, with all of their roles; e.g. inner means
        /// 2 and 3 give a mean of 5. Each reference place becomes an arc between the new transition
        /// and the place it refers to, keeping the arc type, name, description, support points and
        /// token counts; the page is deleted last.
        /// </summary>
        public static PNMLTransition ConvertedToTransition(PNMLPage page) {
            PNMLTransition result = new PNMLTransition(false, // provisional
                page.Center, page.Dimension, page.Container);
            result.Name = page.Name;
            result.Description = page.Description;

            double mean = 0;
            double deviation = 0;
            double costFx = 0;
            double costPrTU = 0;
            foreach (PNMLTransition trans in page.net.AllTransitions())
            {
                mean += trans.ProcessingTimeMean;
                deviation += trans.ProcessingTimeDeviation;
                costFx += trans.ProcessingCostFixed;
                costPrTU += trans.ProcessingCostPerTimeUnit;

                foreach (PNMLRole role in trans.PossibleRoles)
                    result.AddRole(role);
            }
                result.ProcessingTimeMean = mean;
                result.ProcessingTimeDeviation = deviation;
                result.ProcessingCostFixed = costFx;
                result.ProcessingCostPerTimeUnit = costPrTU;


            PNMLTransPlaceArcs conns = new PNMLTransPlaceArcs();
            foreach (PNMLReferencePlace place in page.net.refPlace)
            {
                // The arc joins the new transition to the outer place that the reference stands
                // for.
                PNMLTransPlaceArc newArc = new PNMLTransPlaceArc(place.ArcType, result, place.Ref);
                newArc.Name = place.Name;
                newArc.Description = place.Description;
                // The support points are cloned so the new arc does not share the list owned by
                // the reference's arc inside the page.
                newArc.SupportPoints = place.Arc.SupportPoints.Clone();

                newArc.SetNrTokensConsumed(place.Arc.NrTokensConsumed);
                newArc.SetNrTokensProduced(place.Arc.NrTokensProduced);
                conns.Add(newArc);
            }
            page.Delete();
            return result;
        }

        public override void Apply(IPNMLSelection sel)
        {
            // Iterates over a clone because the loop removes from and adds to sel.
            foreach(PNMLNetElement e in sel.Clone()) {
                if(e is PNMLPage) {
                    PNMLPage page = (PNMLPage)e;
                    sel.Remove(page);
                    // The page's attached arcs are left out of the selection as well, so only the
                    // replacement elements end up selected.
                    foreach (PNMLArc attached in page.ConnectingArcsWithVirtual)
                        sel.Remove(attached);

                    if (_keepContent)
                        sel.AddRange(flatten(page));
                    else
                    {
                        PNMLTransition newT = ConvertedToTransition(page);
                        sel.Add(newT);
                    } // if (_keepContent)
                } //if(e is PNMLPage)
            } // foreach(PNMLNetElement e in sel.Clone())
        } // public override void Apply(IPNMLSelection sel)
    }
}
