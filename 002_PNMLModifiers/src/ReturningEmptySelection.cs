using PNML;
using PNML.Collections;

namespace PNMLModifiers
{
    /// <summary>
    /// Tells if the result of the modifier applied on any net, is an empty selection.
    /// </summary>
    public abstract class ReturningEmptySelection : PNMLModifier
    {
        /// <summary>
        /// The modifier is run on a clone, so the caller's selection is never changed; Apply must
        /// therefore work on a selection clone.
        /// </summary>
        public override bool Applies( IPNMLSelectionRO sel ) // or isReducing should be a better name
        {
            IPNMLSelection cloned = sel.Clone();
            this.Apply( cloned );
            return cloned.IsEmpty();
        }
    }
}
