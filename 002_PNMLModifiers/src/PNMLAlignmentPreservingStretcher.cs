/*
 * Pairs a one-dimensional stretcher with first flag true, guarded by the wider-than-high
 * predicate, with one whose first flag is false; both pass false as second flag.
 */
using PNML;

namespace PNMLModifiers
{
    public class PNMLAlignmentPreservingStretcher : PNMLConditionalOrModifier
    {
        public PNMLAlignmentPreservingStretcher()
            :base(new IPNMLModifier[] {
                new PNMLSelConditionalModifier( new PNML1DStretcher(true, false),
    					new PNMLSelectionPredicate(LayoutUtilities.WiderThanHigh) ),
					new PNML1DStretcher(false, false) 
            })
        {}
    }
}
