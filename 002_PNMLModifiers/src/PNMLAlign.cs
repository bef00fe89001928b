using System.Drawing;
using System;

using PNML;
using PNML.Collections;

using Number = System.UInt32;

namespace PNMLModifiers
{
    /// <summary>
    /// Align center to each other.
    /// </summary>
    public class PNMLAlign : PNMLHVAdjustment
    {

        public PNMLAlign(bool vertically)
            :base(vertically)
        {
        }

        /// <summary>
        /// Check whether the transformation is applicable for the given selection.
        /// </summary>
        /// <returns>if applicable.</returns>
        public override bool Applies(IPNMLSelectionRO sel)
        {
            // Applicable only when at least two nodes differ in the coordinate being aligned; zero
            // or one node never applies.
            int count = 0;
            int val = 0; // horizontal/vertical
            foreach (PNMLNode node in sel.Nodes)
            {
                ++count;
                if (count == 1)
                    val = nodeCenter(node, !vertically); // the one to align to
                else
                    if(val != nodeCenter(node, !vertically))// horizontal
                        return true;
            }
            return false; // all the same.
        }
        public override void Apply(IPNMLSelection sel)
        {
            if(!this.Applies(sel))
                return;

            int count = 0;

            double center = 0;

            IPNMLNodeEnumerable nodes = ((IPNMLSelectionRO)sel).Nodes;


            // enumeration only one at a time...
            foreach(PNMLNode node in nodes) {
                ++count;
                int x_y = nodeCenter(node, !vertically);
                // Running mean: after k nodes center is the mean of those k, e.g. 10 then 20 gives
                // 10, then 10*1/2+20/2 = 15.
                center *= System.Convert.ToSingle(count-1)/count;
                center += System.Convert.ToSingle(x_y)/count;
            } // iterating enumeration safe
            // Guards the loop below; with fewer than two nodes there is nothing to align.
            if(count < 2) return;

            int val = System.Convert.ToInt32(center);

            foreach (PNMLNode node in nodes)
            {
                // Modify the Center to reflect change.
                if (vertically)
                    node.Center = new Point(val, node.cY);
                else // horizontal
                    node.Center = new  Point(node.cX, val); 
            }
        }
   }
}
