/*
 * Holds a delegate that names the primary element. Primary calls it anew on each use and returns
 * null when no delegate was given.
 */
using PNML;
using PNMLModifiers;

namespace PNMLModifiers {
	public abstract class PNMLModifierWithPrimarySelector:PNMLModifier {
		private PNMLNetElementProvider _primarySelector;
		protected PNMLModifierWithPrimarySelector(PNMLNetElementProvider primarySelector) {
			_primarySelector=primarySelector;
		}
		public PNMLNetElement Primary() {
			if(_primarySelector==null){return null;}else{return _primarySelector();}
		}
	}
}
