' Merges parallel arcs between the same transition and place into one arc whose type combines both
' types. PNMLBiflowControlModifier switches between splitting biflows and this merging according
' to two flags. For each transition and place pair, the first arc met is kept as the survivor.
' Each later arc that PNMLTransPlaceArc.CanCombineTypes accepts is taken out of the selection, its
' token counts are added to the survivor, and it is deleted. The control modifier owns one
' instance of each direction's modifier and delegates to one of them.
Imports PNML
Imports PNML.Common
Imports PNML.Collections
Imports PNML.Collections.Common

Namespace PNMLModifiers
Public Class PNMLCombineToBiflow
	Inherits PNMLModifier
	''' <summary>
	''' Keeps the first arc seen for each transition and place; later arcs between the two are
	''' compared only with that first one.
	''' </summary>
	Protected Overrides Default ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
		Get
			' The key is a Tuple of the transition and the place, so flow direction does not enter
			' it. Arcs in both directions between the same pair share one survivor.
			Dim firstArc As New Dictionary(Of Object, PNMLTransPlaceArc)
			For Each NE As PNMLNetElement In sel.Clone
				If TypeOf NE Is PNMLTransPlaceArc Then
					Dim arc As PNMLTransPlaceArc = DirectCast(NE, PNMLTransPlaceArc)
					Dim ends = Tuple.Create(arc.transNode, arc.placeNode)
					If Not firstArc.ContainsKey(ends) Then
						firstArc(ends) = arc
					Else
						Dim arc2 As PNMLTransPlaceArc = firstArc(ends)
						' Returns True on the first combinable pair. With no such pair the getter
						' ends and yields the default False.
						If canSwallow(arc2, arc) Then Return True
					End If
				End If
			Next
		End Get
	End Property
	Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
		Dim firstArc As New Dictionary(Of Object, PNMLTransPlaceArc)
		For Each NE As PNMLNetElement In sel.Clone
			If TypeOf NE Is PNMLTransPlaceArc Then
				Dim arc As PNMLTransPlaceArc = DirectCast(NE, PNMLTransPlaceArc)
				Dim ends = Tuple.Create(arc.transNode, arc.placeNode)
				If Not firstArc.ContainsKey(ends) Then
					firstArc(ends) = arc
				Else
					Dim arc2 As PNMLTransPlaceArc = firstArc(ends)
					If canSwallow(arc2, arc) Then
						' The later arc leaves sel before swallow deletes it from the net.
						sel.Remove(arc)
						swallow(arc2, arc)
					End If
				End If
			End If
		Next
	End Sub

	Private Shared Function canSwallow(ByVal arc1 As PNMLTransPlaceArc, ByVal arc2 As PNMLTransPlaceArc) As Boolean
		If arc2 Is Nothing Then Return False
		If arc2 Is arc1 Then Return False
		Return _
		arc2.transNode Is arc1.transNode _
		AndAlso arc2.placeNode Is arc1.placeNode _
		AndAlso PNMLTransPlaceArc.CanCombineTypes(arc2.FullType, arc1.FullType)
	End Function
	Private Shared Sub swallow(ByVal arc1 As PNMLTransPlaceArc, ByVal arc2 As PNMLTransPlaceArc)
		If Not canSwallow(arc1, arc2) Then Exit Sub
		arc1.SetNrTokensConsumed(arc1.NrTokensConsumed + arc2.NrTokensConsumed)
		arc1.SetNrTokensProduced(arc1.NrTokensProduced + arc2.NrTokensProduced)
		arc1.SetFullType(PNMLTransPlaceArc.CombinedTypes(arc2.FullType, arc1.FullType))
		' The survivor keeps its own route. The swallowed arc's support points are copied only
		' when the survivor has none.
		If arc1.SupportPoints.Count = 0 Then arc1.SupportPoints = arc2.SupportPoints.Clone
		arc2.Delete()
	End Sub
End Class

Public Class PNMLBiflowControlModifier
	Inherits PNMLModifier
	ReadOnly _bi2oppositeModifier As New PNMLBiflowToOppositeModifier
	ReadOnly _opposite2biModifier As New PNMLCombineToBiflow
	Private _biflowsAllowed As Boolean = True
	Public Property BiflowsAllowed() As Boolean
		Get
			Return _biflowsAllowed
		End Get
		Set(ByVal value As Boolean)
			_biflowsAllowed = value
		End Set
	End Property
	Private _oppositeFlowsAllowed As Boolean = True
	Public Property OppositeFlowsAllowed() As Boolean
		Get
			Return _oppositeFlowsAllowed
		End Get
		Set(ByVal value As Boolean)
			_oppositeFlowsAllowed = value
		End Set
	End Property
	Protected Overrides Default ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
		Get
			' Both flags on means there is nothing to convert. With both off no branch matches, so
			' the getter yields False.
			If _biflowsAllowed AndAlso _oppositeFlowsAllowed Then Return False
			If Not _biflowsAllowed AndAlso _oppositeFlowsAllowed Then
				Return _bi2oppositeModifier.Applies(sel)
			End If
			If _biflowsAllowed AndAlso Not _oppositeFlowsAllowed Then
				Return _opposite2biModifier.Applies(sel)
			End If
		End Get
	End Property
	Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
		If _biflowsAllowed AndAlso _oppositeFlowsAllowed Then Exit Sub
		If Not _biflowsAllowed Then
			_bi2oppositeModifier.Apply(sel)
		Else
			_opposite2biModifier.Apply(sel)
		End If
	End Sub
End Class

End Namespace
