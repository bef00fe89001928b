/*
 * Splits each selected biflow arc in two. The original keeps its ID and its biflow type but
 * consumes zero tokens, while a new inflow arc between the same transition and place takes its
 * name, description, a copy of its support points and its consumed count, and joins the selection.
 */
using PNML;

namespace PNMLModifiers {
	public class PNMLBiflowToOppositeModifier:PNMLModifier {
		public override bool Applies(IPNMLSelectionRO sel) {
			foreach(PNMLNetElement e in sel){if(e is PNMLTransPlaceArc && (e as PNMLTransPlaceArc).FullType=="biflow"){return true;}}
			return false;
		}
		public override void Apply(IPNMLSelection sel) {
			// A clone is iterated so that sel.Add can run inside the loop.
			foreach(PNMLNetElement e in sel.Clone()){
				if(e is PNMLTransPlaceArc) {
					PNMLTransPlaceArc a=e as PNMLTransPlaceArc;
					if(a.FullType=="biflow") {
						sel.Add(splitArc(a));
					}
				}
			}
		}
		private static PNMLTransPlaceArc splitArc(PNMLTransPlaceArc arc) {
			PNMLTransPlaceArc r=new PNMLTransPlaceArc("inflow",arc.transNode,arc.placeNode);
			r.Name=arc.Name;
			r.Description=arc.Description;
			r.SupportPoints=arc.SupportPoints.Clone();
			r.SetNrTokensConsumed(arc.NrTokensConsumed);
			arc.SetNrTokensConsumed(0); // but keep its ID!
			return r;
		}
	}
}
