/*
 * Applies a System.Drawing Matrix to a selection's geometry. transform gathers node corners (or
 * centers) and arc support points into one array in selection order, transforms them in a single
 * call, and then writes them back while walking the selection in the same order. Both passes must
 * therefore match element for element.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Collections.Generic;
using PNMLModifiers;
using PNML;
using PNML.Collections;
using Drawing;

namespace PNMLModifiers {
	public class PNMLLinearlyTransform:PNMLModifier {
		private Matrix _transformationMatrix;
		public static Matrix HorizontalFlip {get{return HorizontalFlip_t;}}
		/// <summary>
		/// Maps the unit square's upper-left, upper-right and lower-left corners to (1,0), (0,0)
		/// and (1,1), so x becomes 1-x and y is kept; the vertical flip below does the same for y.
		/// </summary>
		private static Matrix HorizontalFlip_t=new Matrix(new Rectangle(0,0,1,1),
			new Point[]{new Point(1,0),new Point(0,0),new Point(1,1)});
		public static Matrix VerticalFlip {get{return VerticalFlip_t;}}
		private static Matrix VerticalFlip_t=new Matrix(new Rectangle(0,0,1,1),
			new Point[]{new Point(0,1),new Point(1,1),new Point(0,0)});
		public static Matrix LeftRotate {get{
			// The rotation is added on first access, while the shared matrix is still identity,
			// and later calls reuse it.
			if(LeftRotate_t.IsIdentity){LeftRotate_t.Rotate(270);}
			return LeftRotate_t;
		}}
		private static Matrix LeftRotate_t=new Matrix();
		public static Matrix RightRotate {get{
			if(RightRotate_t.IsIdentity){RightRotate_t.Rotate(90);}
			return RightRotate_t;
		}}
		private static Matrix RightRotate_t=new Matrix();
		public static Matrix ScaleBy(PointF scale){
			Matrix r=new Matrix();
			r.Scale(scale.X,scale.Y);
			return r;
		}
		public PNMLLinearlyTransform(Matrix t):base(){
			_transformationMatrix=t;
		}
		public override bool Applies(IPNMLSelectionRO sel) {
			// An identity matrix would move nothing, so it does not count as applying.
			return sel.HasPosition && _transformationMatrix.IsIdentity==false;
		}
		public override void Apply(IPNMLSelection sel) {
			if(!Applies(sel)){return;}
			transform(sel,Matrix,true);
		}
		protected virtual Matrix Matrix {get{return _transformationMatrix;}}
		protected static void transform(IPNMLSelectionRO sel,Matrix t,bool useCorners) {
			Points points=new Points();
			foreach(PNMLNetElement e in sel){
				if(e is PNMLNode){
					PNMLNode n=(PNMLNode)e;
					if (useCorners) {
						points.Add(new Point(n.Left,n.Top));
						points.Add(new Point(n.Right,n.Bottom));
					} else {
						points.Add(n.Center);
					}
				}else if(e is PNMLArc){
					PNMLArc a=(PNMLArc)e;
					points.AddRange(a.SupportPoints);
				}
			}
			// Points is indexed from 1, so rp[i] takes points[i+1]; the extra last slot stays at
			// (0,0) and is never read back.
			Point[] rp=new Point[points.Count()+1];
			for(int i=0;i<=points.Count()-1;i++)
			{rp[i]=points[i+1];}
			t.TransformPoints(rp);
			int ri=0;
			foreach(PNMLNetElement e in sel){
				if(e is PNMLNode){
					 PNMLNode n=(PNMLNode)e;
					if (useCorners) {
						// Min and max rebuild the corners because flips and rotations can swap
						// them: a horizontal flip turns Left 10 and Right 30 into -9 and -29,
						// which gives a new left of -29 and a new right of -9.
						Point ul=new Point(Math.Min(rp[ri].X,rp[ri+1].X),Math.Min(rp[ri].Y,rp[ri+1].Y));
						Point br=new Point(Math.Max(rp[ri].X,rp[ri+1].X),Math.Max(rp[ri].Y,rp[ri+1].Y));
						RectangleByC r=new RectangleByC(new Rectangle(ul,new Size(br.X-ul.X,br.Y-ul.Y)));
						n.Center=r.Center;
						n.Dimension=new Size(r.Radius.Width*2,r.Radius.Height*2);
						ri+=2;
					} else {
						n.Center=rp[ri];
						ri++;
					}
				}else if(e is PNMLArc){
					PNMLArc a=(PNMLArc)e;
					for(int i=1;i<=a.SupportPoints.Count();i++){
						a.SupportPoints[i]=rp[ri];
						ri++;
					}
				}
			}
		}
	}
}
