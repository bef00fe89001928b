using System;

using PNML;
using PNML.Utilities;
using PNML.Collections;

namespace PNMLModifiers
{
    /// <summary>
    /// The class to merge (via arc unification) overlapping nodes, 
    /// or one node into another, if only one is in a selection context.
    /// </summary>
    public class PNMLMergeNodes : PNMLModifier
    {
        #region  Swallowing

        /// <summary>
        /// Tells if a node can be swallowed by another node.
        /// </summary>
        /// <param name="eater">the node that would swallow</param>
        /// <param name="food">the node to be swallowed</param>
        /// <returns>true only if the prototype and other type attributes match, 
        /// and they do not fail to match as unified referenced nodes.</returns>
        public static bool CanSwallow( PNMLNode eater, PNMLNode food )
        {
            // A null on either side means no swallow, so callers can pass nodes they have not
            // checked.
            if ( eater == null || food == null ) return false;

            // A node never swallows itself, and both nodes must have exactly the same runtime
            // type, so a subclass never merges with its base class.
            if ( food == eater ) return false;
            if ( food.GetType() != eater.GetType() ) return false;

            // The cast of eater is safe because both nodes were just shown to have the same type.
            if ( food is PNMLPlace &&
                ( ( PNMLPlace ) food ).IsStore != ( ( PNMLPlace ) eater ).IsStore ) return false;

            if ( food is PNMLTransition &&
                ( ( PNMLTransition )food ).IsXor != ( ( PNMLTransition )eater ).IsXor ) return false;

            // Comments, in-page nodes and pages carry content of their own and are never merged.
            if ( food is PNMLComment ) return false;
            if ( food is PNMLInPage ) return false;
            if ( food is PNMLPage ) return false;

            // A reference place merges only with another place or reference place, and only under
            // the conditions tested below.
            if ( eater is PNMLReferencePlace )
            {
                PNMLReferencePlace eaterRefPl = ( PNMLReferencePlace ) eater;
                if ( !( food is PNMLRefOrPlace ) ) return false;

                // food is now a referenceplace as well
                if ( food is PNMLReferencePlace )
                {
                    PNMLReferencePlace foodRefPl = ( PNMLReferencePlace )food;

                    // Two reference places merge only when they point at the same node and their
                    // arc types can be combined.
                    if ( eaterRefPl.Ref != foodRefPl.Ref ) return false;
                    return PNMLTransPlaceArc.CanCombineTypes( eaterRefPl.ArcType, foodRefPl.ArcType );
                }

                // food is now a normal place
                if ( eaterRefPl.IsReferredTo() )
                    return food.ConnectingArcsWithVirtual.IsEmpty();
                else
                    return food.ConnectingArcsWithVirtual.IsSingleton();
            }
            return true;
        }
        /// <summary>
        /// Shared arc merger used to unify the duplicate arcs that appear once the food's arcs have
        /// been redirected to the eater.
        /// </summary>
        private static IPNMLModifier Swallow_arcMerger = new PNMLMergeArcs();

        /// <summary>
        /// The instance of merger :<i>Swallow(PNMLNode eater, PNMLNode food)</i> 
        /// makes node <i>eater</i> swallow node <i>food</i>. 
        /// </summary>
        /// <param name="eater">the node that swallows</param>
        /// <param name="food">the node to be swallowed</param>
        public static void Swallow( PNMLNode eater, PNMLNode food )
        {
            // Every arc end maps to itself except the food, which maps to the eater, so each
            // copied arc runs to the eater in place of the food.
            PNMLNetElementBijection map = new PNMLNetElementBijection();

            // changes the ends of the copied arcs to the matching nodes in production net,
            // but drops away the copy of the food node itself and the outgoing arcs:
            foreach ( PNMLArc arc in food.ConnectingArcsWithVirtual )
            {
                map.SetOf( arc.sourceNode, arc.sourceNode );
                map.SetOf( arc.targetNode, arc.targetNode );
            }
            // changes the copy of the food node to the eater in the production net:
            map.SetOf( food, eater );

            // Only copies that land in the eater's net are collected, so the arc merger works on a
            // single net.
            PNMLSelection merger = new PNMLSelection( eater.Container );

            // copy the food nodes arcs and register a map from the old to the new:
            foreach ( PNMLArc origArc in food.ConnectingArcsWithVirtual.Clone() )
            {
                // The arc list is cloned first because copying adds new arcs while the loop is
                // still running.
                origArc.CopyToUsing( origArc.Container, map );
                PNMLArc copiedArc = ( PNMLArc ) map.Of( origArc );

                if ( copiedArc.Container == eater.Container )
                    merger.Add( copiedArc );
            }
            Swallow_arcMerger.Apply( merger );
            // The food is deleted only after its arcs have been copied and merged, because the
            // copying reads the food's arcs.
            food.Delete();
        }

        #endregion
        #region Public Commands

        /// <summary>
        /// Applies a selection of a net context, if some element can eat another element included in this selection.
        /// </summary>
        /// <param name="sel">some selection</param>
        /// <returns>true, if an element in sel can eat another element in the corresponding net</returns>
        public override bool Applies( IPNMLSelectionRO sel )
        {
            IPNMLNodesRO selNodes = sel.Nodes;
            // An eater is looked for only among nodes outside the selection, and only selected
            // nodes can be eaten.
            IPNMLNodesRO otherNodes = ( sel.Net.ContentAsSelection.Except( sel ) ).Nodes;
            foreach ( PNMLNode nodeover in otherNodes )
            {
                foreach ( PNMLNode node in selNodes )
                {
                    // The nodes must overlap on the canvas as well as pass CanSwallow.
                    if ( nodeover.Bounds.IntersectsWith( node.Bounds ) && CanSwallow( nodeover, node ) ) return true;
                }
            }
            return false;
        }

        /// <summary>
        /// The modifier acts on any selection context, if some element eats another. 
        /// One arbitrary element inside sel is eated by another element inside sel.
        /// The surviving element is added to the selection context 
        /// as well as all the connecting arcs adjacent to the eating (surviver)element. 
        /// </summary>
        /// <param name="sel">the selection on which the eating can apply</param>
        public override void Apply( IPNMLSelection sel )
        {
            IPNMLNodesRO selNodes = sel.Nodes;
            IPNMLNodesRO otherNodes = ( sel.Net.ContentAsSelection.Except( sel ) ).Nodes;
            foreach ( PNMLNode nodeover in otherNodes )
            {
                foreach ( PNMLNode node in selNodes )
                {
                    if ( sel.Contains( node ) && nodeover.Bounds.IntersectsWith( node.Bounds ) && CanSwallow( nodeover, node ) )
                    {
                        // The far-end nodes of the selected arcs are recorded before the swallow,
                        // because those arcs are gone once the food is deleted.
                        PNMLNodes overlappinglyAdjacentNodes = new PNMLNodes();
                        foreach ( PNMLArc arc in node.ConnectingArcsWithVirtual )
                        {
                            if ( sel.Contains( arc ) )
                            {
                                overlappinglyAdjacentNodes.Add( arc.sourceNode );
                                overlappinglyAdjacentNodes.Add( arc.targetNode );
                            }
                        }
                        // The swallowed node is taken out of the recorded ends so that only the
                        // neighbours remain.
                        overlappinglyAdjacentNodes.Remove( node );

                        // The food leaves the selection before it is deleted, and the eater takes
                        // its place afterwards.
                        sel.Remove( node );

                        Swallow( nodeover, node );
                        sel.Add( nodeover );

                        // The eater's arcs that reach a recorded neighbour are selected again, so
                        // the connections that were selected stay selected after the merge.
                        foreach ( PNMLArc arc in nodeover.ConnectingArcsWithVirtual )
                        {
                            if ( overlappinglyAdjacentNodes.Contains( arc.sourceNode )
                                || overlappinglyAdjacentNodes.Contains( arc.targetNode ) )
                                sel.Add( arc );
                        }
                    }
                }
            }
        }
        #endregion

    }
}
