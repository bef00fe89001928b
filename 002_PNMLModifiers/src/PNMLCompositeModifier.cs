/*
 * Base for modifiers built from other modifiers: the constructor copies the array's members in
 * order into a list exposed read-only, and subclasses decide how to run them.
 */
using PNML;
using PNMLModifiers;
using PNMLModifiers.Collections;

namespace PNMLModifiers {	
	public abstract class PNMLCompositeModifier:PNMLModifier {
		private PNMLIModifiers _members=new PNMLIModifiers();
		public IPNMLIModifiersCountableRO Members {get {return _members;}}
		protected PNMLCompositeModifier(IPNMLModifier[] members):base() {
			foreach(IPNMLModifier m in members){_members.Add(m);}
		}
	}
}
