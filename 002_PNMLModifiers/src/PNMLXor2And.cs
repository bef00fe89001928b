/*
 * Turns each selected XOR transition into a subnet with PNMLChangeToSubnet, working through the
 * scratch observable selection all. When a page is added there, interjectPlace scales the page's
 * content by 2 and then by 0.5. It then replaces each transition on the page with a place at the
 * same center, linked to every former neighbour place by the opposite arc type.
 */
using System.Drawing;
using PNML;
using PNML.Collections;
using Drawing;

namespace PNMLModifiers {
	public class PNMLXor2And:PNMLModifier {
		private static IPNMLModifier _interjectPlace_doubler=new PNMLLinearlyTransformCentered(PNMLLinearlyTransform.ScaleBy(new PointF(2f,2f)));
		private static IPNMLModifier _interjectPlace_sizehalver=new PNMLLinearlyTransformCentered(PNMLLinearlyTransform.ScaleBy(new PointF(0.5f,0.5f)));
		private static IPNMLModifier apply_t2s=new PNMLChangeToSubnet();
		public override bool Applies(IPNMLSelectionRO sel) {
			foreach(PNMLTransition t in sel.Transitions){if(t.IsXor){return true;}}
			return false;
		}
		private void interjectPlace(PNMLNetElement elem) {if(!(elem is PNMLPage)){return;}
			PNMLNet n=(elem as PNMLPage).net;
			_interjectPlace_doubler.Apply(n.ContentAsSelection);
			_interjectPlace_sizehalver.Apply(n.ContentAsSelection);
			// A clone is iterated because each transition is deleted inside the loop.
			foreach(PNMLTransition t in n.trans.Clone()){
				PNMLPlace p=new PNMLPlace(false,false,t.Center,PNMLRefOrPlace.DefaultSize,t.Container);
				foreach(PNMLTransPlaceArc a in t.ConnectingArcs){
					string ft=a.FullType;
					// The new place becomes case sensitive if any neighbour's place is.
					if(a.placeNode.MyPlace.IsCaseSensitive){p.IsCaseSensitive=true;}
					Connecting.Connect(a.placeNode,p,PNMLTransPlaceArc.OppositeFullType(ft));
				}
				t.Delete();
			}
		}
		public override void Apply(IPNMLSelection sel){
			PNMLObservableSelection all=new PNMLObservableSelection(sel.Net);
			all.Adding+=new PNMLObservableSelection.AddingEventHandler(interjectPlace);
			all.Removing+=new PNMLObservableSelection.RemovingEventHandler(sel.Remove);
			foreach(PNMLTransition t in sel.Transitions) {
				if(t.IsXor){
					// The Removing forward is detached around Clear, so emptying the scratch
					// selection does not also deselect earlier results in sel.
					all.Removing-=new PNMLObservableSelection.RemovingEventHandler(sel.Remove);
					all.Clear();
					all.Removing+=new PNMLObservableSelection.RemovingEventHandler(sel.Remove);
					all.Adding+=new PNMLObservableSelection.AddingEventHandler(interjectPlace);
					all.Add(t);
					all.Adding-=new PNMLObservableSelection.AddingEventHandler(interjectPlace);
					// While the conversion runs, the elements it adds also reach sel, and its
					// removals reach sel through the Removing handler.
					all.Adding+=new PNMLObservableSelection.AddingEventHandler(sel.Add);
					apply_t2s.Apply(all);
				}
			}
		}
	}
}
