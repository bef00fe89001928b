using PNML;
using PNML.Utilities;
using PNML.Collections;

namespace PNMLModifiers
{
    /// <summary>
    /// PNMLOnPrimaryModifier implements the IPNMLModifier interface.
    /// It is a kind of <i>super modifier</i>, for changing a context 
    /// to a context with only one element, embedding it in a <i>modifier</i>.
    /// These changes require additional commands as used above.
    /// </summary>
    public class PNMLOnPrimaryModifier : PNMLModifierWithPrimarySelector, IPNMLModifierWithPrimarySelector
    {
        #region handle delegates

        /// <summary>
        /// The wrapped modifier is given only the primary element, never the caller's context.
        /// </summary>
        private IPNMLModifier _modifier;
        
        protected IPNMLModifier modifier
        {
            get { return _modifier; }
        }
        #endregion
        
        #region Constructor, Cloner
        
        /// <summary>
        /// Takes a modifier m and a kind of primary selector as arguments.
        /// </summary>
        /// <param name="m">the modifier</param>
        /// <param name="primarySelector">the way to pick the argument</param>
        public PNMLOnPrimaryModifier( IPNMLModifier m, PNMLNetElementProvider primarySelector )
            : base( primarySelector )
        {
            _modifier = m;
        }
        
        /// <summary>
        /// Takes an elemental modifier em and a kind of primary selector as arguments.
        /// </summary>
        /// <param name="em">the elemental modifier</param>
        /// <param name="primarySelector">the way to pick the argument</param>
        public PNMLOnPrimaryModifier( PNMLElementModifier em , PNMLNetElementProvider primarySelector )
            : this( new PNMLEachElementModifier( em ), primarySelector ) { }
        #endregion

        #region Public Commands

        protected IPNMLSelection primarySelection
        {
            get
            {
                PNMLNetElement prim = this.Primary();
                // There is no primary element, so there is no selection to give the wrapped
                // modifier.
                if ( prim == null ) return null;
                // A new single-element selection is built on every read, so changes the wrapped
                // modifier makes to it are not passed back.
                PNMLSelection sel = new PNMLSelection( prim.Container );
                sel.Add( prim );
                return sel;
            }
        }
        /// <summary>
        /// Applies if element modifier applies on primarySelector in a simplified selection.
        /// </summary>
        /// <param name="sel">the selection with henceforth selected elements in mind</param>
        /// <returns>whether the modifier applies</returns>
        public override bool Applies( IPNMLSelectionRO sel )
        {
            IPNMLSelection slct = this.primarySelection;
            if ( slct == null ) return false;
            // The sel argument is ignored; the result depends only on the primary element.
            return modifier.Applies( slct );
        }
        /// <summary>
        /// Applies a modifier to a primary selector applied to a selection context
        /// </summary>
        /// <param name="sel">the context</param>
        public override void Apply( IPNMLSelection sel )
        {
            // Apply does nothing unless Applies holds, so the wrapped modifier is never run on a
            // missing primary element.
            if ( !this.Applies( sel ) ) return;
            modifier.Apply( this.primarySelection );
        }
        #endregion
    }
}
