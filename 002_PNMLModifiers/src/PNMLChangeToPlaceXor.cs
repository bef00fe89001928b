/*
 * Replaces each selected transition with the page Converting.Xor4Trans builds for it. In the
 * selection the transition and its arcs are swapped for the page and the page's arcs, and then the
 * transition is deleted.
 */
using PNML;

namespace PNMLModifiers {
	public class PNMLChangeToPlaceXor:PNMLModifier {
		public override bool Applies(IPNMLSelectionRO sel) {
			foreach(PNMLNetElement e in sel){if(e is PNMLTransition){return true;}}
			return false;
		}
		public override void Apply(IPNMLSelection sel) {
			// A clone is iterated because the loop both adds to and removes from sel.
			foreach(PNMLNetElement e in sel.Clone()){
				if(e is PNMLTransition){
					PNMLTransition t=e as PNMLTransition;
					PNMLPage p=Converting.Xor4Trans(e as PNMLTransition);
					sel.Add(p);
					foreach(PNMLTransPlaceArc a in p.ConnectingArcs){sel.Add(a);}
					foreach(PNMLTransPlaceArc a in t.ConnectingArcs){sel.Remove(a);}
					sel.Remove(t);t.Delete();
				}
			}
		}
	}
}
