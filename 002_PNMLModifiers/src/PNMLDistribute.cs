using System;
using System.Collections;

using PNML;
using PNML.Collections;

using Math = System.Math;

namespace PNMLModifiers
{
    /// <summary>
    /// The modifier to distribute nodes either vertically or horizontally.
    /// </summary>
    public class PNMLDistribute : PNMLHVAdjustment
    {
        private static PNMLNodeSorter _nodesByCx; // sorted by Cx
        private static PNMLNodeSorter _nodesByCy;

        /// <summary>
        /// Initializes the distributing modifier.
        /// </summary>
        /// <param name="vertically">whether to distribute vertically rather than horizontally</param>
        public PNMLDistribute( bool vertically )
            : base( vertically )
        {
            // The sorters are static and are rebuilt by every constructor, so all instances share
            // the last ones made.
            _nodesByCx = new PNMLNodeSorter( delegate( PNMLNode n1, PNMLNode n2 ) { return n1.cX.CompareTo( n2.cX ); } );
            _nodesByCy = new PNMLNodeSorter( delegate( PNMLNode n1, PNMLNode n2 ) { return n1.cY.CompareTo( n2.cY ); } );
        }
        private static int nodeStart( PNMLNode node, bool vertically )
        {
            if ( vertically ) return node.Top;
            return node.Left;
        }
        private static int nodeEnd( PNMLNode node, bool vertically )
        {
            if ( vertically ) return node.Bottom;
            return node.Right;
        }
        /// <summary>
        /// Applies on any selection if Distribute could make a change 
        /// in a many-to-one fasion.
        /// </summary>
        /// <param name="sel">the context</param>
        /// <returns>whether the selection can meaningfully be distributed</returns>
        public override bool Applies( IPNMLSelectionRO sel )
        {
            return this._distribute( sel, false );
        }
        /// <summary>
        /// Distributes a selection of nodes either vertically or horizontally.
        /// If there are only two nodes in the selection; no distribution will occur.
        /// </summary>
        /// <param name="sel">the original selection</param>
        public override void Apply( IPNMLSelection sel )
        {
            this._distribute( sel, true );
        }

        /// <summary>
        /// PNMLDistribute distributes center of mass, so that 
        /// the area between the two nodes with the minimal and 
        /// maximal distance away is split equally between all nodes have minimal and maximal distance. 
        /// </summary>
        /// <param name="sel">the selection of nodes</param>
        /// <param name="reallyDoIt">whether to move the nodes or only tell if they would move</param>
        private bool _distribute( IPNMLSelectionRO sel, bool reallyDoIt )
        {
            bool modified = false;
            IPNMLNodesCountableRO sortedNodes;
            if ( vertically )
                sortedNodes = _nodesByCy.Sorted( sel.Nodes );
            else
                sortedNodes = _nodesByCx.Sorted( sel.Nodes );

            // With fewer than three nodes the two outer nodes already set the layout, so there is
            // nothing to move.
            if ( sortedNodes.Count() < 3 ) return false;       // If there are only two nodes in 
            // the selection; no distribution will occur.

            int ss = int.MinValue; // Should not happen in the distribution.

            int pos = int.MinValue;
            int st = int.MaxValue;
            int en = int.MinValue;
            ArrayList square = new ArrayList(); // List of square variables 
            // square[i] helds the distance between 
            // the ith artificial node and its
            // successor (the i+1) ...

            foreach ( PNMLNode node in sortedNodes )
            {
                // Nodes that share a centre coordinate are treated as one group, spanning from the
                // smallest start to the largest end.
                int nodePos = nodeCenter( node, vertically );
                //if no progress: combine information, minimal start of node, max end ...
                if ( nodePos == pos )
                {
                    st = Math.Min( nodeStart( node, vertically ), st );
                    en = Math.Max( nodeEnd( node, vertically ), en );
                }
                // Otherwise:
                // save information on distance from start value to end value, and then save node information 
                // in start and end ...
                else
                {
                    // Each entry is the gap from the end of the previous group to the start of
                    // this group; no gap is added for the first group.
                    if ( ss != int.MinValue ) square.Add( st - ss );
                    ss = en;
                    pos = nodePos;
                    st = nodeStart( node, vertically );
                    en = nodeEnd( node, vertically );
                }
            }
            // Initial boundary case:
            if ( square.Count < 1 ) return false;

            // Final boundary case:
            square.Add( st - ss ); // the distance between the last node and the extreme end.

            // The main algorithm:
            // Sum all distances ...
            {
                double distance = 0;
                // The target gap is the mean of all the gaps; for example, gaps of 10 and 30 give
                // 20 for each.
                foreach ( int sq in square ) distance += sq;
                //...and divide with the number of nodes.
                distance = distance / square.Count;
                // Now, find the difference between where a node is, and where it should be:
                {
                    int squareI = -1;
                    pos = int.MinValue;
                    modified = false;
                    int distI = 0;
                    foreach ( PNMLNode node in sortedNodes )
                    {
                        int nodePos = nodeCenter( node, vertically );
                        if ( nodePos != pos )
                        {
                            squareI++;
                            pos = nodePos;
                            // sum the so far computed distance from the start value:
                            if ( squareI == 0 ) distI = 0;
                            else distI += ( int ) square[squareI - 1];
                        }
                        if ( squareI == 0 ) continue; // the first is always in the right place
                        if ( squareI == square.Count ) break; // the last is already in the right place

                        // each node should have the distance, 
                        // but provided that the left adjecent one hasn't taken the distance of the current.
                        int distI1 = Convert.ToInt32( distance * squareI );

                        // A node moves by the difference between its target offset and its current
                        // offset; with reallyDoIt false, the first such difference returns true
                        // without moving anything.
                        if ( distI1 != distI )
                        {
                            if ( !reallyDoIt ) { return true; }

                            if ( vertically ) node.Offset( 0, distI1 - distI );
                            else node.Offset( distI1 - distI, 0 );
                            modified = true;
                        }
                    }
                }
            }
            return modified;
        }
    }
}
