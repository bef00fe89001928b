using PNML;
using PNML.Collections;

namespace PNMLModifiers
{
    /// <summary>
    /// PNMLSelect all implements the <c>IPNMLModifier</c> interface
    /// It applies, if the selection context does not select all elements in the net
    /// and it applies by embodying all elements in the selection context.
    /// </summary>
    public class PNMLSelectAll : PNMLModifier, IPNMLModifier
    {
        #region Public Commands

        /// <summary>
        /// Applies if the selection context does not select all elements in the net
        /// </summary>
        /// <param name="sel">the selection context</param>
        /// <returns> whether the selection context does not select all elements in the net</returns>
        public override bool Applies( IPNMLSelectionRO sel )
        {
            // It applies when some element of the net lies outside the selection, so it is false
            // for an empty net.
            return !sel.Net.ContentAsSelection.Except( sel ).IsEmpty();
        }

        /// <summary>
        /// Applies itself by embodying all elements in the selection context.
        /// </summary>
        /// <param name="sel">the selection context</param>
        public override void Apply( IPNMLSelection sel )
        {
            // Adding the whole content leaves elements that are already selected in the selection.
            sel.AddRange( sel.Net.ContentAsSelection );
        }
        #endregion
    }
}
