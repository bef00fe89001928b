/*
 * Merges selected transition-place arcs that join the same transition and place into the first
 * such arc met, provided their types can be combined. Both Applies and Apply key a dictionary on
 * the (transition, place) pair. swallow then adds the later arc's token counts and type into the
 * first arc and deletes the later one. Applies stops at the first mergeable pair without changing
 * anything.
 */
using PNML;
using PNML.Collections;

namespace PNMLModifiers
{
    public class PNMLCombineToBiflow : PNMLModifier
	{
		public override bool Applies( IPNMLSelectionRO sel )
		{
		    // Tuple keys compare their components, so arcs with the same transition and place
		    // objects share one entry.
		    var firstArc = new System.Collections.Generic.Dictionary<object, PNMLTransPlaceArc>();       
			foreach (PNMLNetElement ne in sel.Clone())
			{
				if (!(ne is PNMLTransPlaceArc)) continue;
				PNMLTransPlaceArc tpa = (PNMLTransPlaceArc)ne;
				// The first arc seen for each transition and place is the one that absorbs later
				// matches.
				var ends = System.Tuple.Create( tpa.transNode, tpa.placeNode );
				if (!firstArc.ContainsKey( ends )) firstArc[ends] = tpa;
				else
				{
    				PNMLTransPlaceArc arc = firstArc[ends];
				    if (canSwallow(arc, tpa)) return true;
				}
			}
			return false;
		}
		
		public override void Apply (IPNMLSelection sel)
		{
		    var firstArc = new System.Collections.Generic.Dictionary<object, PNMLTransPlaceArc>();       
			// Iterating a clone lets the loop remove absorbed arcs from the selection while
			// enumerating.
			foreach (PNMLNetElement ne in sel.Clone())
			{
				if (!(ne is PNMLTransPlaceArc)) continue;
				PNMLTransPlaceArc tpa = (PNMLTransPlaceArc)ne;
				var ends = System.Tuple.Create( tpa.transNode, tpa.placeNode );
				if (!firstArc.ContainsKey( ends )) firstArc[ends] = tpa;
				else
				{
    				PNMLTransPlaceArc arc = firstArc[ends];
				    if (canSwallow(arc, tpa))
				    {
				        // The absorbed arc leaves the selection before swallow deletes it, so the
				        // selection does not keep a deleted arc.
				        sel.Remove(tpa);
				        swallow(arc, tpa);
				    }
				}
			}
		}
		
		/// <summary>
		/// True only for two distinct arcs, arc2 non-null, with the same transition and place,
		/// whose full types CombineTypes accepts.
		/// </summary>
		static bool canSwallow(PNMLTransPlaceArc arc1, PNMLTransPlaceArc arc2)
		{
		    if (arc2 == null) return false;
		    if (arc2 == arc1) return false;
		    return 
		        ( arc2.transNode == arc1.transNode ) &&
		        ( arc2.placeNode == arc1.placeNode ) &&
		        PNMLTransPlaceArc.CanCombineTypes(arc2.FullType, arc1.FullType);
		}

		/// <summary>
		/// Rechecks canSwallow so an unsuitable pair is left alone. Example: consumed 1, produced 0
		/// absorbing consumed 0, produced 2 gives consumed 1, produced 2, and the type comes from
		/// CombinedTypes.
		/// </summary>
		static void swallow(PNMLTransPlaceArc arc1, PNMLTransPlaceArc arc2)
		{
		    if (!canSwallow(arc1, arc2)) return;
		    arc1.SetNrTokensConsumed(arc1.NrTokensConsumed + arc2.NrTokensConsumed);
		    arc1.SetNrTokensProduced(arc1.NrTokensProduced + arc2.NrTokensProduced);
		    arc1.SetFullType( PNMLTransPlaceArc.CombinedTypes(arc2.FullType, arc1.FullType) );
		    // Support points are copied only when the kept arc has none, so its own routing wins.
		    if (arc1.SupportPoints.Count() == 0) arc1.SupportPoints = arc2.SupportPoints.Clone();
		    arc2.Delete();
		}
	}
}
