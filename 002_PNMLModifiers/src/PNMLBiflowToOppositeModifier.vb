' Splits every biflow arc in the selection into two arcs. A new inflow arc takes over the consumed
' token count, and the original arc keeps only its produced count. applies reports whether any
' biflow arc is selected, and apply adds each new arc to the selection.
Imports PNML

Namespace PNMLModifiers
  Public Class PNMLBiflowToOppositeModifier
    Inherits PNMLModifier

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      For Each r In sel
        If TypeOf r Is PNMLTransPlaceArc AndAlso DirectCast(r, PNMLTransPlaceArc).FullType = "biflow" Then Return True
      Next
      Return False
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      ' Loops over a clone because the loop adds arcs to sel.
      For Each r In sel.Clone
        If TypeOf r Is PNMLTransPlaceArc Then
          Dim arc = CType(r, PNMLTransPlaceArc)
          If arc.FullType = "biflow" Then sel.Add(splitArc(arc))
        End If
      Next
    End Sub

    Private Shared Function splitArc(ByVal arc As PNMLTransPlaceArc) As PNMLTransPlaceArc
      Dim newArc As New PNMLTransPlaceArc("inflow", arc.transNode, arc.placeNode)
      newArc.Name = arc.Name
      newArc.Description = arc.Description
      newArc.SupportPoints = arc.SupportPoints.Clone
      newArc.SetNrTokensConsumed(arc.NrTokensConsumed)
      ' For example, a biflow arc consuming 2 and producing 1 becomes a new arc consuming 2, while
      ' the original now consumes 0 and still produces 1.
      arc.SetNrTokensConsumed(0)
      Return newArc
    End Function

  End Class

End Namespace
