Imports PNML
Imports PNML.Collections
Imports PNML.Collections.Common
Imports PNML.Connecting

Namespace PNMLModifiers
''' <summary>
''' If the selection has any intermediate places (with in and output]),
''' intermediate places are connected by means of an inst transition. 
''' </summary>
Public Class PNMLIntermediatePlaceConnector
	Inherits PNMLModifier
	'If the selection has any intermediate places (with in and output]),
	'intermediate places are connected by means of an inst transition. 
	Private Shared ReadOnly Property intermediates(ByVal sel As IPNMLSelectionRO) As IPNMLPlacesRO
		Get
			' Non-store places with at least one input arc and one output arc.
			Dim result As New PNMLPlaces
			For Each PL As PNMLPlace In sel.Places
				If PL.IsStore Then Continue For
				If PL.InputArcs.IsEmpty Then Continue For
				If PL.OutputArcs.IsEmpty Then Continue For
				result.Add(PL)
			Next
			Return result
		End Get
	End Property
	Protected Overrides Default ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
		Get
			Return Not intermediates(sel).IsEmpty
		End Get
	End Property
	Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
		' The two picks are independent, so P1 and P2 can be the same place.
		Dim P1 As PNMLPlace = intermediates(sel).Any(rndGen)
		Dim P2 As PNMLPlace = intermediates(sel).Any(rndGen)
		sel.Add(P1)
		sel.Add(P2)
		' Only one arc of the connection's result is added to the selection.
		sel.Add(Connect(P1, P2, "inflow").Arcs.One)
	End Sub
End Class
End Namespace
