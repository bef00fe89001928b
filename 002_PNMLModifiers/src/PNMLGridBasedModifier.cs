/*
 * Base for grid-snapping modifiers. The grid is fetched from the provider on each access, and a
 * null provider falls back to a grid built from three empty sizes.
 */
using PNML;
using Drawing;
using System.Drawing;

namespace PNMLModifiers {
	public abstract class PNMLGridBasedModifier:PNMLModifier {
		private GridProvider _gridProvider;
		private static Grid dummyGridProvider() {
			return new Grid(new Size(),new Size(),new Size());
		}
		protected Grid Grid {get {return _gridProvider();}}
		protected PNMLGridBasedModifier(GridProvider g):base() {_gridProvider=new GridProvider(dummyGridProvider);
			if(g !=null){_gridProvider=g;}
		}
	}
}
