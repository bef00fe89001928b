/*
 * Works on each selected non-store place. It makes an unmarked copy, and for every output arc,
 * virtual ones included, adds an arc from the copy to that transition with the same consumed
 * count. The original arc is deleted, or kept with zero consumed when it also produces. Place and
 * copy are then joined by an outflow connection.
 */
using System.Collections.Generic;
using PNML;
using PNML.Collections;

namespace PNMLModifiers
{
    public class PNMLTransitionInterjection : PNMLModifier
	{
		private static PNMLPlaces allChannels(IPNMLSelection sel)
		{
			PNMLPlaces channels = new PNMLPlaces();
			foreach (PNMLPlace pl in sel.Places) if (!pl.IsStore) channels.Add(pl);
			return channels;
        }

		
        public override bool Applies( IPNMLSelectionRO sel )
		{
			foreach (PNMLPlace pl in sel.Places) if (!pl.IsStore) return true;
			return false;
		}

		public override void Apply( IPNMLSelection sel )
		{
			// allChannels builds a separate list first, so places added during the loop, such as
			// bufCopy, are not visited.
			foreach (PNMLPlace pl in allChannels(sel))
			{
				PNMLNetElements copies = new PNMLNetElements();
				copies.Add((PNMLNetElement)pl);
				PNMLPlace bufCopy = (PNMLPlace)((PNMLNetElement)pl).Container.CopyFrom (copies).Of ((PNMLNetElement)pl);
				bufCopy.Marking.Clear();
				sel.Add( bufCopy );
				PNMLTransPlaceArcs arcsToGo = new PNMLTransPlaceArcs();
				foreach (PNMLTransPlaceArc a in ((PNMLNode)pl).OutputArcsWithVirtual)
				{
					PNMLTransPlaceArc link2bufCopy =
						((IPNMLTransPlaceArcsRO)((IPNMLSelectionRO)Connecting.Connect( bufCopy, a.transNode, "inflow")).Arcs).One;
					sel.Add(link2bufCopy);
					link2bufCopy.SetNrTokensConsumed(a.NrTokensConsumed); 
					// For example, consumed 2, produced 1 stays as consumed 0, produced 1.
					if (a.NrTokensProduced == 0) arcsToGo.Add(a);
					else
					{
						//transform arc into a "virtual" one
						a.SetNrTokensConsumed(0);
					}
				}
				foreach (PNMLTransPlaceArc arc in arcsToGo) arc.Delete();
				sel.AddRange( Connecting.Connect( pl, bufCopy, "outflow") );
			}
			    
		} 
    }
}
