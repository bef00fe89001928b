/*
 * Deletes every selected element and empties the selection. Virtual arcs attached to selected refs
 * or places are added first, so they are deleted too.
 */
using PNML;

namespace PNMLModifiers {
	public class PNMLDelete:PNMLModifier {
		public override bool Applies(IPNMLSelectionRO sel) {
			return !sel.IsEmpty();
		}
		public override void Apply(IPNMLSelection sel) {
			foreach(PNMLRefOrPlace refOrPlace in sel.RefOrPlaces) {
				foreach(PNMLPagePlaceArc a in refOrPlace.ConnectingVirtualArcs) {
					sel.Add(a);
				}
			}
			foreach(PNMLNetElement e in sel){e.Delete();}
			sel.Clear();
		}
	}
}
