' Merges parallel arcs between the same transition and place into one arc. Both applies and apply
' walk a clone of the selection and keep the first arc for each node pair as its anchor. Each
' later arc is tested against that anchor with canSwallow. apply then removes the later arc from
' the selection and folds it into the anchor through swallow, which deletes the later arc.
Imports PNML
Imports PNML.Collections
Imports PNMLUtilities

Namespace PNMLModifiers
  Public Class PNMLCombineToBiflow
    Inherits PNMLModifier
    ''' <summary>
    ''' The first arc seen for each transition and place is the anchor. Later arcs between the
    ''' same two nodes are compared only with the anchor, never with each other.
    ''' </summary>
    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      ' Keys are the pair of end nodes, so arcs between the same transition and place share one
      ' anchor whatever their flow type.
      Dim firstArc = New Dictionary(Of Tuple(Of PNMLTransition, PNMLRefOrPlace), PNMLTransPlaceArc)
      For Each r In sel.Clone
        If TypeOf r Is PNMLTransPlaceArc Then
          Dim arc = DirectCast(r, PNMLTransPlaceArc)
          Dim ends = Tuple.Create(arc.transNode, arc.placeNode)
          If Not firstArc.ContainsKey(ends) Then
            firstArc(ends) = arc
            Continue For
          End If
          Dim arc1 = firstArc(ends)
          If canSwallow(arc1, arc) Then Return True
        End If
      Next
      Return False
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      Dim firstArc = New Dictionary(Of Tuple(Of PNMLTransition, PNMLRefOrPlace), PNMLTransPlaceArc)
      ' Loops over a clone because arcs are removed from sel inside the loop.
      For Each r In sel.Clone
        If TypeOf r Is PNMLTransPlaceArc Then
          Dim arc = DirectCast(r, PNMLTransPlaceArc)
          Dim ends = Tuple.Create(arc.transNode, arc.placeNode)
          If Not firstArc.ContainsKey(ends) Then
            firstArc(ends) = arc
            Continue For
          End If
          Dim arc1 = firstArc(ends)
          If canSwallow(arc1, arc) Then
            sel.Remove(arc)
            swallow(arc1, arc)
          End If
        End If
      Next
    End Sub

    Private Shared Function canSwallow(ByVal arc1 As PNMLTransPlaceArc, ByVal arc2 As PNMLTransPlaceArc) As Boolean
      If arc2 Is Nothing Then Return False
      If arc2 Is arc1 Then Return False
      Return arc2.transNode Is arc1.transNode AndAlso arc2.placeNode Is arc1.placeNode AndAlso _
             PNMLTransPlaceArc.CanCombineTypes(arc2.FullType, arc1.FullType)
    End Function

    Private Shared Sub swallow(ByVal arc1 As PNMLTransPlaceArc, ByVal arc2 As PNMLTransPlaceArc)
      If Not canSwallow(arc1, arc2) Then Return
      ' Token counts add up, and the anchor takes the combined type, so a later arc on the same
      ' pair is tested against the updated type. For example, an anchor consuming 1 that swallows
      ' an arc producing 1 ends up consuming 1 and producing 1.
      arc1.SetNrTokensConsumed(arc1.NrTokensConsumed + arc2.NrTokensConsumed)
      arc1.SetNrTokensProduced(arc1.NrTokensProduced + arc2.NrTokensProduced)
      arc1.SetFullType(PNMLTransPlaceArc.CombinedTypes(arc2.FullType, arc1.FullType))
      If arc1.SupportPoints.Count = 0 Then arc1.SupportPoints = arc2.SupportPoints.Clone
      arc2.Delete()
    End Sub
  End Class
End Namespace
