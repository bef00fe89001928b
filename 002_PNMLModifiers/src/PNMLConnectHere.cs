/*
 * Connects the selection to the primary element in two ways, chosen by the primary's type: inflow
 * and U for a process, outflow and R for anything else. Each connection type is handled by its own
 * PNMLConnectHereWithType.
 */
using PNML;

namespace PNMLModifiers {
	public class PNMLConnectHere:PNMLModifierWithPrimarySelector {
		private IPNMLModifier _inflowModifier,_outflowModifier,_rModifier,_uModifier;
		public PNMLConnectHere(PNMLNetElementProvider primarySelector):base(primarySelector){
			_inflowModifier=new PNMLConnectHereWithType(primarySelector,"inflow");
			_outflowModifier=new PNMLConnectHereWithType(primarySelector,"outflow");
			_rModifier=new PNMLConnectHereWithType(primarySelector,"R");
			_uModifier=new PNMLConnectHereWithType(primarySelector,"U");
		}
		public override bool Applies(IPNMLSelectionRO sel) {
			PNMLNetElement p=Primary();
			if(p==null){return false;}
			if(p is PNMLProcess){return _inflowModifier.Applies(sel)||_uModifier.Applies(sel);}
			else{return _outflowModifier.Applies(sel)||_rModifier.Applies(sel);}
		}
		public override void Apply(IPNMLSelection sel) {
			if(!Applies(sel)){return;}
			// sel2 is copied before either modifier runs, so both start from the same selection;
			// afterwards its result is merged back into sel.
			IPNMLSelection sel2=sel.Clone();
			if(Primary() is PNMLProcess){_inflowModifier.Apply(sel);_uModifier.Apply(sel2);}
			else{_outflowModifier.Apply(sel);_rModifier.Apply(sel2);}
			sel.AddRange(sel2);
		}
	}
}
