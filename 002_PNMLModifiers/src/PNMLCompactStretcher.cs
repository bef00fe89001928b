/*
 * Pairs a one-dimensional stretcher with first flag true, guarded by the wider-than-high
 * predicate, with one whose first flag is false; both pass true as second flag.
 */
using PNML;

namespace PNMLModifiers
{
    public class PNMLCompactStretcher : PNMLConditionalOrModifier
    {
        public PNMLCompactStretcher()
            :base(new IPNMLModifier[] {
                new PNMLSelConditionalModifier( new PNML1DStretcher(true, true),
    					new PNMLSelectionPredicate(LayoutUtilities.WiderThanHigh) ),
					new PNML1DStretcher(false, true) 
            })
        {}
    }
}
