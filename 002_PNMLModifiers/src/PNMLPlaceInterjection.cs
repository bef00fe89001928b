/*
 * Picks one random plain transition from the selection, one that is not an emitter, collector or
 * xor, and copies it. It then moves the transition's outputs onto the copy and joins the original
 * and the copy with an inflow connection, whose results join the selection.
 */
using PNML;
using PNML.Collections;

namespace PNMLModifiers
{
    public class PNMLPlaceInterjection : PNMLModifier
	{
        private static IPNMLTransitionsRO allAnds(IPNMLSelection sel)
        {
			PNMLTransitions ands = new PNMLTransitions();
			foreach (PNMLTransition trans in sel.Transitions ) 
			    if (!(trans.IsEmitter || trans.IsCollector || trans.IsXor)) ands.Add(trans);
			return ands;
		}
		
        public override bool Applies( IPNMLSelectionRO sel )
		{
			foreach (PNMLTransition trans in sel.Transitions ) if (!(trans.IsEmitter || trans.IsCollector || trans.IsXor)) return true;
			return false;
		}

		public override void Apply( IPNMLSelection sel )
		{
			PNMLTransition randomAnd = allAnds(sel).Any(rndGen);
			if (randomAnd == null) return;
			PNMLNetElements copies = new PNMLNetElements();
			copies.Add((PNMLNetElement)randomAnd);
			PNMLTransition andCopy = (PNMLTransition)((PNMLNetElement)randomAnd).Container.CopyFrom (copies).Of ((PNMLNetElement)randomAnd);
			sel.Add( andCopy );
			PNMLTransPlaceArcs arcsToGo = new PNMLTransPlaceArcs();
		    foreach (PNMLTransPlaceArc a in randomAnd.OutputArcs)
			{
				// Each output's produced count moves to a new arc between its place and the copy.
				PNMLTransPlaceArc link2andCopy = 
					((IPNMLTransPlaceArcsRO)((IPNMLSelectionRO)Connecting.Connect( ((PNMLProcessPlaceArc)a).placeNode, andCopy,"outflow" )).Arcs).One;
				sel.Add(link2andCopy);
				link2andCopy.SetNrTokensProduced(a.NrTokensProduced);
				// An arc that only produced has nothing left, so it is deleted. For example,
				// consumed 1, produced 2 instead stays as consumed 1, produced 0.
				if (a.NrTokensConsumed == 0) arcsToGo.Add(a);
				else
				{
					//transform arc into a "virtual" one
					a.SetNrTokensProduced(0);
				}
			}
			// Deletion waits until the loop is over, leaving OutputArcs unchanged while it is
			// enumerated.
			foreach (PNMLTransPlaceArc arc in arcsToGo) arc.Delete();
			sel.AddRange( Connecting.Connect( randomAnd, andCopy, "inflow") );	    
		} 
    }
}
