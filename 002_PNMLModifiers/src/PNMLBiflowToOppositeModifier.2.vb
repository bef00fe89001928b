' Splits each selected biflow arc into two arcs between the same transition and place. A new
' inflow arc takes over the token consumption, and the original arc keeps only what it produces.
' Each new arc is added to the selection.
Imports PNML
Imports PNML.Common
Imports PNML.Collections.Common

Namespace PNMLModifiers
Public Class PNMLBiflowToOppositeModifier
	Inherits PNMLModifier
	Protected Overrides Default ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
		Get
			For Each NE As PNMLNetElement In sel
				If TypeOf NE Is PNMLTransPlaceArc Then
					If DirectCast(NE, PNMLTransPlaceArc).FullType = "biflow" Then
						Return True
					End If
				End If
			Next
		End Get
	End Property
	Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
		' The loop runs over a clone because it adds arcs to sel.
		For Each NE As PNMLNetElement In sel.Clone
			If TypeOf NE Is PNMLTransPlaceArc Then
				Dim arc As PNMLTransPlaceArc = DirectCast(NE, PNMLTransPlaceArc)
				If arc.FullType = "biflow" Then
					sel.Add(splitArc(arc))
				End If
			End If
		Next
	End Sub

	Private Shared Function splitArc(ByVal arc As PNMLTransPlaceArc) As PNMLTransPlaceArc
		splitArc = New PNMLTransPlaceArc("inflow", arc.transNode, arc.placeNode)
		splitArc.Name = arc.Name
		splitArc.Description = arc.Description
		splitArc.SupportPoints = arc.SupportPoints.Clone
		' Consumption moves to the new arc. Zeroing it on the original keeps it from being counted
		' twice.
		splitArc.SetNrTokensConsumed(arc.NrTokensConsumed)
		arc.SetNrTokensConsumed(0)
	End Function
End Class
End Namespace
