using PNML;
using PNML.Utilities;
using PNML.Collections;

namespace PNMLModifiers
{
    /// <summary>
    /// The modifier that connects the elements of a selection context
    /// with the primary element, using arcs of a given type.
    /// </summary>
    public class PNMLConnectHereWithType : PNMLModifierWithPrimarySelector
    {
        /// <summary>
        /// The type of every arc created by this modifier; it is fixed at construction.
        /// </summary>
        private string _arcType;

        /// <summary>
        /// Initializes a connecting modifier with a primary selector and an arc type.
        /// </summary>
        /// <param name="primarySelector">the way to pick the element to connect to</param>
        /// <param name="arcType">the type of the arcs to create</param>
        public PNMLConnectHereWithType( PNMLNetElementProvider primarySelector, string arcType )
            : base( primarySelector )
        {
            _arcType = arcType;
        }

        private bool canConnect( PNMLNetElement elem )
        {
            PNMLNetElement primary = this.Primary();
            if ( elem == null || primary == null ) return false;
            // Both nodes must be in the same net, and neither may be a comment or an in-page node.
            if ( elem.Container != primary.Container ) return false;
            if ( !( elem is PNMLNode ) || !( primary is PNMLNode ) ) return false;
            if ( elem is PNMLComment || primary is PNMLComment ) return false;
            if ( elem is PNMLInPage || primary is PNMLInPage ) return false;

            // Whichever side is a place or reference place is passed first, so
            // Connecting.CanConnect gets the place-like node in its first position.
            if ( elem is PNMLRefOrPlace )
                return Connecting.CanConnect( ( PNMLRefOrPlace ) elem, ( PNMLNode ) primary, _arcType );
            if ( primary is PNMLRefOrPlace )
                return Connecting.CanConnect( ( PNMLRefOrPlace ) primary, ( PNMLNode ) elem, _arcType );
            // Two nodes that are neither places nor reference places can be joined by any arc type
            // except a store type.
            return !PNMLTransPlaceArc.IsStoreType( _arcType );
        }

        private IPNMLSelection connect( PNMLNetElement elem )
        {
            // An element that cannot be connected gives an empty selection, so Apply can add the
            // result without checking it.
            if ( !canConnect( elem ) ) return new PNMLSelection( elem.Container );
            PNMLNetElement primary = this.Primary();
            if ( !( elem is PNMLNode ) || !( primary is PNMLNode ) ) return new PNMLSelection( elem.Container );
            return Connecting.Connect( ( PNMLNode ) elem, ( PNMLNode ) primary, _arcType );
        }

        #region Public Commands

        /// <summary>
        /// Applies if some element in the selection context can be connected to the primary element.
        /// </summary>
        /// <param name="sel">the selection context</param>
        /// <returns>whether some element can be connected</returns>
        public override bool Applies( IPNMLSelectionRO sel )
        {
            foreach ( PNMLNetElement elem in sel )
            {
                if ( canConnect( elem ) ) return true;
            }
            return false;
        }

        /// <summary>
        /// Connects each element of the selection context to the primary element
        /// and adds the created arcs to the selection context.
        /// </summary>
        /// <param name="sel">the selection context</param>
        public override void Apply( IPNMLSelection sel )
        {
            // A clone is walked because the created arcs are added to sel during the loop.
            foreach ( PNMLNetElement elem in sel.Clone() )
            {
                sel.AddRange( connect( elem ) );
            }
        }
        #endregion
    }
}
