' Splits a randomly chosen non-store place in two. The copy starts with an empty marking and takes
' over feeding the transitions that the original fed. The original is linked to the copy through
' Connect with an outflow type, and the resulting elements join the selection.
Imports PNML
Imports PNML.Collections

Namespace PNMLModifiers
  Public Class PNMLTransitionInterjection
    Inherits PNMLModifier

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      For Each r In sel.Places
        If Not r.IsStore Then Return True
      Next
      Return False
    End Function

    Private Shared Function allChannels(ByVal sel As IPNMLSelection) As IPNMLPlacesRO
      Dim res = New PNMLPlaces
      For Each r In sel.Places
        If Not r.IsStore Then res.Add(r)
      Next
      Return res
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      Dim oldChannel = allChannels(sel).Any(rndGen)
      If oldChannel Is Nothing Then Return
      Dim copied As New PNMLNetElements
      copied.Add(oldChannel)
      Dim newChannel = DirectCast(oldChannel.Container.CopyFrom(copied).Of(oldChannel), PNMLPlace)
      newChannel.Marking.Clear()
      Dim deleteArcs As New PNMLTransPlaceArcs

      For Each oldArc As PNMLTransPlaceArc In oldChannel.OutputArcsWithVirtual
        Dim newArc = Connect(newChannel, oldArc.transNode, "inflow").Arcs.One
        newArc.SetNrTokensConsumed(oldArc.NrTokensConsumed)
        ' An arc that only consumed is removed, while one that also produced keeps producing with
        ' consumption set to 0. For example, an arc consuming 1 and producing 2 becomes one that
        ' consumes 0 and produces 2, plus a new arc from the copy consuming 1. Deletion is
        ' deferred until after the loop.
        If oldArc.NrTokensProduced = 0 Then
          deleteArcs.Add(oldArc)
        Else
          oldArc.SetNrTokensConsumed(0)
        End If
      Next
      For Each a In deleteArcs
        a.Delete()
      Next
      sel.AddRange(Connect(oldChannel, newChannel, "outflow"))
    End Sub

  End Class

End Namespace
