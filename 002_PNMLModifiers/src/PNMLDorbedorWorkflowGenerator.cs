/*
 * Hands three members to the weighted random base: an initial modifier wrapping
 * PNMLTrivialPWorkflowWithToken, a PNMLTransitionInterjection and a
 * PNMLIntermediatePlaceConnector.
 */
using PNML;
using PNML.Collections;

namespace PNMLModifiers
{
    public class PNMLDorbedorWorkflowGenerator : PNMLWeightedRandomModifier
	{
		public PNMLDorbedorWorkflowGenerator():base( new IPNMLModifier[]{
						new PNMLInitialModifier(new PNMLTrivialPWorkflowWithToken()),
						new PNMLTransitionInterjection(), 
						new PNMLIntermediatePlaceConnector()
		} ){}
    }
}
