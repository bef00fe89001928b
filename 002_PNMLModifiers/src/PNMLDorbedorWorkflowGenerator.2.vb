' Builds a weighted random modifier over three choices: seeding a trivial workflow with a token,
' interjecting a transition, and connecting intermediate places.
Imports PNML
Imports PNML.Common

Namespace PNMLModifiers
Public Class PNMLDorbedorWorkflowGenerator
	Inherits PNMLWeightedRandomModifier
	Public Sub New()
		MyBase.New(New IPNMLModifier() { _
			   New PNMLInitialModifier(New PNMLTrivialPWorkflowWithToken), _
			   New PNMLTransitionInterjection, _
			   New PNMLIntermediatePlaceConnector _
			   })
	End Sub
End Class
End Namespace
