/*
 * Runs every member that applies, pass after pass, on an observable copy of the selection until a
 * whole pass raises no Changed event. The result is then copied back into sel.
 */
using PNML;

namespace PNMLModifiers {
	public class PNMLUntilSameSelectionModifier:PNMLCompositeModifier {
		public PNMLUntilSameSelectionModifier(IPNMLModifier[] members):base(members){}
		private bool changed;
		private void isChanged(){changed=true;}
		public override bool Applies(IPNMLSelectionRO sel) {
			foreach(IPNMLModifier m in Members){return m.Applies(sel);}
			return false;
		}
		public override void Apply(IPNMLSelection sel) {
			PNMLObservableSelection osel=new PNMLObservableSelection(sel.Net);
			osel.Changed+=new PNMLObservableSelection.ChangedEventHandler(isChanged);
			osel.AddRange(sel);
			// Set to true so that the first pass always runs.
			changed=true;
			while(changed){changed=false;
				foreach(IPNMLModifier m in Members){
					if(m.Applies(osel)){m.Apply(osel);}
				}
			}
			sel.Clear();
			sel.AddRange(osel);
		}
	}
}
