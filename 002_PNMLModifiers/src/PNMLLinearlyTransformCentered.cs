/*
 * Applies the stored matrix about the selection's center rather than the origin.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using PNML;

namespace PNMLModifiers
{
    public class PNMLLinearlyTransformCentered : PNMLLinearlyTransform
    {
        public PNMLLinearlyTransformCentered(Matrix t) : base(t) {}

        public override void Apply(IPNMLSelection sel) {
			Matrix newM = Matrix.Clone();
			Point center = sel.Center;
			// Prepend then Append gives translate to origin, matrix, translate back, so the center
			// point itself stays fixed.
			newM.Translate(-center.X, -center.Y, MatrixOrder.Prepend);
			newM.Translate(center.X, center.Y, MatrixOrder.Append);
			transform(sel, newM, true);
			newM.Dispose();
        }
    }
    
}
