using PNML;
using PNML.Utilities;
using PNML.Collections;

namespace PNMLModifiers
{
    /// <summary>
    /// PNMLUnoverlapStretcher is a modifier where the basic modifier is : PNMLCompactStretcher
    /// embedded in : PNMLSelectiveModifier ...
    /// </summary>
    public class PNMLUnoverlapStretcher : PNMLModifier
    {
        /// <summary>
        /// The field is static, so every new instance replaces the modifier that all instances
        /// share.
        /// </summary>
        static IPNMLModifier theModifier;

        /// <summary>
        /// Initializes a unoverlaping stretched modifier for nodes.
        /// </summary>
        public PNMLUnoverlapStretcher() : base()
        {
            // Each selected element is handled as its own selection, and only nodes are passed on
            // to the compact stretcher.
            theModifier = new PNMLEachElementAsSelModifier(
                new PNMLSelectiveModifier(
                new PNMLCompactStretcher(),
                new PNMLNetElementPredicate( IsNode )
                )
                );
        }
        private static bool IsNode( PNMLNetElement elem )
        {
            return elem is PNMLNode;
        }
        /// <summary>
        /// Applies only if the base modifier applies.
        /// </summary>
        /// <param name="sel">the netelement selection</param>
        /// <returns>the result of applying the base modifier</returns>
        public override bool Applies( IPNMLSelectionRO sel )
        {
            return theModifier.Applies( sel );
        }
        /// <summary>
        /// Applies only if the base modifier applies.
        /// </summary>
        /// <param name="sel">the netelement selection</param>
        public override void Apply( IPNMLSelection sel )
        {
            theModifier.Apply( sel );
        }

    }
}
