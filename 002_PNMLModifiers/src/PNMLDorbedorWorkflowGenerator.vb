' Builds a generator from three modifiers: an initial trivial one-token workflow, transition
' interjection and intermediate place connection. All three are passed to the weighted random
' base.
Imports PNML
Imports PNMLUtilities

Namespace PNMLModifiers
  Public Class PNMLDorbedorWorkflowGenerator
    Inherits PNMLWeightedRandomModifier
    Sub New()
      MyBase.New( _
        New IPNMLModifier() { _
            New PNMLInitialModifier(New PNMLTrivialPWorkflowWithToken), _
            New PNMLTransitionInterjection, _
            New PNMLIntermediatePlaceConnector _
            })
    End Sub
  End Class

End Namespace
