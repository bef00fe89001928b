using PNML;
using PNML.Utilities;
using PNML.Collections;

namespace PNMLModifiers
{
    /// <summary>
    /// PNMLWrapperModifier implements the <see cref="IPNMLModifier"/> interface.
    /// It is a kind of <i>super modifier</i>, for wrapping an ordinary modifier 
    /// by composition pattern. It allows for additional commands.
    /// </summary>
    public class PNMLWrapperModifier : PNMLModifier, IPNMLModifier
    {
        #region field and property and related metods
        
        /// <summary>
        /// Every command is passed straight on to the wrapped modifier; subclasses can add further
        /// commands around it.
        /// </summary>
        private IPNMLModifier _elemModifier;
        
        /// <summary>
        /// Read again about composition pattern in the Design Patterns book!
        /// This property returns the member modifier used in composition.
        /// </summary>
        public IPNMLModifier BaseModifier
        {
            get { return _elemModifier; }
        }
        #endregion

        #region Constructor, Cloner
        
        /// <summary>
        /// Initializes a wrapping modifier with a ordinary modifier elemModifier to be embedded.
        /// </summary>
        /// <param name="elemModifier">the ordinary modifier.</param>
        public PNMLWrapperModifier( IPNMLModifier elemModifier )
        {
            this._elemModifier = elemModifier;
        }
        #endregion

        #region Public Commands

        /// <summary>
        /// The wrapping modifier applies to the context in the same way as the base modifier.
        /// </summary>
        /// <param name="sel">the selection context</param>
        /// <returns>whether the modifier applies</returns>
        public override bool Applies( IPNMLSelectionRO sel )
        {
            // The wrapper adds no test of its own, so it applies exactly when the wrapped modifier
            // applies.
            return this.BaseModifier.Applies( sel );
        }

        /// <summary>
        /// The wrapping modifier applies to the context in the same way as the base modifier.
        /// </summary>
        /// <param name="sel">the selection context</param>
        public override void Apply( IPNMLSelection sel )
        {
            // The wrapped modifier works on the same selection object, so its changes to the
            // selection show through directly.
            this.BaseModifier.Apply( sel );
        }
        #endregion
    }
}
