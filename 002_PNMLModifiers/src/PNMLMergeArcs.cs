using System.Collections;

using PNML;
using PNMLProperties;
using PNMLUtilities;


namespace PNMLModifiers
{
    // Merge two transition-to-place arcs if they coincide and are of the same type
    // (two ordinaries, two inhibitors, two readarcs, two resets or two normals).
    // If the two original arcs are directed by channels, combine their communication parameters
    // in the natural way (tokens are added in nr of consumed and nr of produced).
    // The selected merging arc is removed.
    public class PNMLMergeArcs : PNMLModifier
    {
		/// <summary>
		/// Returns the first arc on the same place with the same transition, a combinable type and
		/// coinciding geometry. The scan includes the arc itself, so it can return its own
		/// argument.
		/// </summary>
		private static PNMLTransPlaceArc arcToMergeWith(PNMLTransPlaceArc arc)
		{
			// The cast assumes every transition-to-place arc is also a process-place arc; any
			// other kind throws.
			foreach (PNMLTransPlaceArc cArc in ((PNMLProcessPlaceArc)arc).placeNode.ConnectingArcs)
			{
				if ((arc.transNode == cArc.transNode)
					&& PNMLTransPlaceArc.CanCombineTypes(arc.FullType, cArc.FullType)
					&& arc.CoincidesWith(cArc))
					return cArc;
			}
			return null;
		}

		public override bool Applies(IPNMLSelectionRO sel)
		{
			foreach (PNMLNetElement iElem in sel)
				if (iElem is PNMLTransPlaceArc)
				{
					PNMLTransPlaceArc arc = (PNMLTransPlaceArc)iElem;
					PNMLTransPlaceArc cArc = arcToMergeWith(arc);
					// A match with the arc itself means there is nothing to merge.
					if (cArc != null && cArc != arc)
						return true;
				}
			// No multiple transition-to-place arcs
			return false;
		}

		public override void Apply(IPNMLSelection sel)
		{
			// Partners are all found before anything is deleted, so no arc's search runs against a
			// half-merged net.
			Hashtable merges = new Hashtable();
			foreach (PNMLNetElement iElem in sel)
				if (iElem is PNMLTransPlaceArc)
				{
					PNMLTransPlaceArc arc = (PNMLTransPlaceArc)iElem;
					PNMLTransPlaceArc cArc = arcToMergeWith(arc);
					if (cArc != null && cArc != arc)
						merges[iElem] = cArc;
				}
			foreach (PNMLTransPlaceArc arc in merges.Keys)
			{
				PNMLTransPlaceArc cArc = (PNMLTransPlaceArc)merges[arc];
				if (PNMLTransPlaceArc.IsDirectedChannelType(arc.FullType))
				{
					// Channel token counts add up, for example 2 consumed plus 3 consumed gives 5.
					cArc.SetNrTokensConsumed(arc.NrTokensConsumed + cArc.NrTokensConsumed); 
					cArc.SetNrTokensProduced(arc.NrTokensProduced + cArc.NrTokensProduced); 
				}
				else
					cArc.SetFullType(PNMLTransPlaceArc.CombinedTypes(arc.FullType, cArc.FullType));
				// The survivor takes the merged arc's place in the selection before the merged arc
				// is deleted.
				sel.Remove(arc);
				sel.Add(cArc);
				// Remove the old arc 
				arc.Delete();
			}
		}
	}
}
