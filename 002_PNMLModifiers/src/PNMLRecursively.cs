using PNML;
using PNML.Utilities;
using PNML.Collections;

namespace PNMLModifiers
{
    /// <summary>
    /// PNMLRecursively implements the <see cref="IPNMLModifier"/> interface.
    /// It is a kind of <i>super modifier</i>. 
    /// The modifier's task is to descent the structure into the pages 
    /// and to apply the <i>submodifier</i> inside the pages. 
    /// Thus the modifier is useful together with modifiers operating inside a page.
    /// 
    /// Prototype: PNMLRecursively : PNMLModifier
    /// </summary>
    public class PNMLRecursively : PNMLModifier, IPNMLModifier
    {
        #region field and property and related metods

        /// <summary>
        /// The submodifier is applied first to the given context and then, through this same
        /// recursive modifier, to every nested page's net, so pages inside pages are reached too.
        /// </summary>
        private IPNMLModifier modifier;

        #endregion

        #region Constructor, Cloner
        
        /// <summary>
        /// Initializes a recursive modifier with a submodifier.
        /// </summary>
        /// <param name="m">the embedded modifier that will be applied to all pages in the context or to the context.</param>
        public PNMLRecursively( IPNMLModifier m )
        {
            this.modifier = m;
        }
        #endregion
        #region Public Commands

        /// <summary>
        /// Applies predicate to a context and each page in it, 
        /// taking into count them for eventual changed state.
        /// </summary>
        /// <param name="sel">the original selection in a net</param>
        /// <returns>true if the submodifier applies on some page in the whole net.</returns>
        public override bool Applies( IPNMLSelectionRO sel )
        {
            // The context itself is tested before any page, so a match at the top level returns
            // without walking the pages.
            if ( modifier.Applies( sel ) ) 
                return true;
            foreach ( PNMLPage page in sel.Pages )
            {
                // Recursing through this.Applies rather than modifier.Applies makes the test reach
                // pages nested at any depth.
                if ( this.Applies( page.net.ContentAsSelection ) ) return true;
            }
            return false;
        }

        /// <summary>
        /// Applies the save modifier on a selection and then on all pages in the net.
        /// </summary>
        /// <param name="sel">the original selection</param>
        public override void Apply( IPNMLSelection sel )
        {
            // The context is modified before its pages are visited, so the page list read next is
            // the one left after the submodifier has run.
            modifier.Apply( sel );
            foreach ( PNMLPage page in sel.Pages )
            {
                // Each page's net is handed over as a fresh whole-content selection, so a
                // selection made in the outer net never restricts the work done inside a page.
                this.Apply( page.net.ContentAsSelection );
            } 
        }

        #endregion
    }
}
