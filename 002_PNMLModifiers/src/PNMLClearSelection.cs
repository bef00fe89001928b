/*
 * Empties the selection; it applies only when the selection is not already empty.
 */
using PNML;

namespace PNMLModifiers
{
    public class PNMLClearSelection : PNMLModifier
    {
		public override bool Applies( IPNMLSelectionRO sel )
		{
			return ! sel.IsEmpty();
		}

		public override void Apply( IPNMLSelection sel )
		{
		    sel.Clear();
		}        
    }
}
