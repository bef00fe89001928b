/*
 * Applies the stored matrix unchanged, with transform's flag false, and only when Applies holds
 * for the selection.
 */
using System.Drawing.Drawing2D;
using PNML;

namespace PNMLModifiers
{
    public class PNMLLinearlyTransformCenters : PNMLLinearlyTransform
    {
        public PNMLLinearlyTransformCenters(Matrix t) : base(t) {}

        public override void Apply(IPNMLSelection sel) {
            if (!Applies(sel)) return;
            transform(sel, Matrix, false);
        }
    }
    
}
