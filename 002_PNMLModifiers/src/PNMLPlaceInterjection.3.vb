' Picks a random transition in the selection that is neither an emitter, a collector nor an Xor,
' and splits it into two transitions in series. A copy is made in the same container and takes
' over the produced side of every output arc. The original and the copy are then joined by an
' inflow connection, whose elements are added to the selection.
Imports PNML
Imports PNML.Collections
Imports PNML.Collections.Common
Imports PNML.Connecting

Namespace PNMLModifiers
''' <summary>
''' adds a place on a random INPUT arc, reroutes the TRAN to a copy of itself
''' i.e. like adding a place in the middle of an input arc
''' </summary>
Public Class PNMLPlaceInterjection
	Inherits PNMLModifier
	Private Shared ReadOnly Property allAnds(ByVal sel As IPNMLSelection) As IPNMLTransitionsRO
		Get
			Dim result As New PNMLTransitions
			For Each And1 As PNMLTransition In sel.Transitions
				If And1.IsEmitter Then Continue For
				If And1.IsCollector Then Continue For
				If And1.IsXor Then Continue For
				result.Add(And1)
			Next
			Return result
		End Get
	End Property
	Protected Overrides Default ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
		Get
			For Each And1 As PNMLTransition In sel.Transitions
				If And1.IsEmitter Then Continue For
				If And1.IsCollector Then Continue For
				If And1.IsXor Then Continue For
				Return True
			Next
		End Get
	End Property
	Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
		Dim And2Move As PNMLTransition = allAnds(sel).Any(rndGen)
		' Nothing happens when no such transition exists.
		If And2Move Is Nothing Then Exit Sub
		Dim NewNE As PNMLTransition

		Dim CopyPNEs As New PNMLNetElements
		CopyPNEs.Add(And2Move)
		NewNE = DirectCast(And2Move.Container.CopyFrom(CopyPNEs).Of(And2Move), PNMLTransition)
		Dim OldArc2Remove As New PNMLTransPlaceArcs
		For Each ArcOld As PNMLTransPlaceArc In And2Move.OutputArcs
			Dim ArcNew As PNMLTransPlaceArc = Connect(ArcOld.placeNode, NewNE, "outflow").Arcs.One
			ArcNew.SetNrTokensProduced(ArcOld.NrTokensProduced)
			' An arc that only produced is deleted. An arc that also consumes stays, with its
			' produced count set to zero.
			If ArcOld.NrTokensConsumed = 0 Then
				OldArc2Remove.Add(ArcOld)
			Else
				ArcOld.SetNrTokensProduced(0)
			End If
		Next
		' Deleting waits until the loop ends, so OutputArcs is not changed while it is being
		' enumerated.
		For Each ArcOld As PNMLTransPlaceArc In OldArc2Remove
			ArcOld.Delete()
		Next

		sel.AddRange(Connect(And2Move, NewNE, "inflow"))
	End Sub
End Class
End Namespace
