/*
 * Base for modifiers that work along one axis, set at construction by vertically; nodeCenter gives
 * a node's cY when vertical and its cX otherwise.
 */
using PNML;
using PNMLUtilities;

namespace PNMLModifiers {
	public abstract class PNMLHVAdjustment:PNMLModifier {
		private bool _vertically;
		protected bool vertically {get{return _vertically;}}
		protected PNMLHVAdjustment(bool vertically) {
			_vertically=vertically;
		}
		protected static int nodeCenter(PNMLNode node,bool vertically) {
			if(vertically){return node.cY;}else{return node.cX;}
		}
	}
}
