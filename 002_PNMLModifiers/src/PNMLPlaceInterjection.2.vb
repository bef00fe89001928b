' Splits a randomly chosen ordinary transition in two; ordinary means it is not an emitter, a
' collector or an Xor. A copy of the transition takes over its output production. The original is
' then linked to the copy through Connect with an inflow type, and the resulting elements join the
' selection.
Imports PNML
Imports PNML.Collections

Namespace PNMLModifiers
  Public Class PNMLPlaceInterjection
    Inherits PNMLModifier

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      For Each r In sel.Transitions
        If Not r.IsEmitter AndAlso Not r.IsCollector AndAlso Not r.IsXor Then Return True
      Next
      Return False
    End Function

    Private Shared Function allAnds(ByVal sel As IPNMLSelection) As IPNMLTransitionsRO
      Dim res = New PNMLTransitions
      For Each r In sel.Transitions
        If Not r.IsEmitter AndAlso Not r.IsCollector AndAlso Not r.IsXor Then res.Add(r)
      Next
      Return res
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      Dim oldAnd = allAnds(sel).Any(rndGen)
      If oldAnd Is Nothing Then Return
      Dim copied As New PNMLNetElements
      copied.Add(oldAnd)
      Dim newAnd = DirectCast(oldAnd.Container.CopyFrom(copied).Of(oldAnd), PNMLTransition)
      Dim deleteArcs As New PNMLTransPlaceArcs
      For Each oldArc As PNMLTransPlaceArc In oldAnd.OutputArcs
        Dim newArc = Connect(oldArc.placeNode, newAnd, "outflow").Arcs.One
        newArc.SetNrTokensProduced(oldArc.NrTokensProduced)
        ' An arc that only produced is removed, while one that also consumed keeps its consumption
        ' with production set to 0. Deletion waits until the loop ends so that OutputArcs is not
        ' changed while it is being enumerated.
        If oldArc.NrTokensConsumed = 0 Then
          deleteArcs.Add(oldArc)
        Else
          oldArc.SetNrTokensProduced(0)
        End If
      Next
      For Each a In deleteArcs
        a.Delete()
      Next
      sel.AddRange(Connect(oldAnd, newAnd, "inflow"))
    End Sub

  End Class

End Namespace
