/*
 * Clears the support points of arcs one element at a time; it applies only to arcs that have at
 * least one support point.
 */
using PNML;

namespace PNMLModifiers
{
    public class PNMLRemoveSupportPoints : PNMLElementModifier
    {
        public override bool Applies(PNMLNetElement elem) {
            if (!(elem is PNMLArc)) return false;
            return ((PNMLArc)elem).SupportPoints.Count()>0;
        }

        public override void Apply(PNMLNetElement elem) {
            if (!(elem is PNMLArc)) return;
            ((PNMLArc)elem).SupportPoints.Clear();
        }
    }


}
