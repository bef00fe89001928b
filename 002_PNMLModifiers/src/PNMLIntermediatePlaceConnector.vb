' Connects two randomly chosen intermediate places with an inflow connection. An intermediate
' place is one not marked as a store that has at least one input arc and at least one output arc.
' applies only checks that such a place exists.
Imports PNML
Imports PNML.Collections
Imports PNMLUtilities

Namespace PNMLModifiers
  Public Class PNMLIntermediatePlaceConnector
    Inherits PNMLModifier

    Private Shared Function intermediates(ByVal sel As IPNMLSelectionRO) As IPNMLPlacesRO
      Dim res = New PNMLPlaces
      For Each r In sel.Places
        If Not r.IsStore AndAlso Not r.InputArcs.IsEmpty AndAlso Not r.OutputArcs.IsEmpty Then res.Add(r)
      Next
      Return res
    End Function

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      Return Not intermediates(sel).IsEmpty
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      Dim p1 = intermediates(sel).Any(rndGen)
      ' The two picks are independent, so p1 and p2 can be the same place.
      Dim p2 = intermediates(sel).Any(rndGen)
      sel.Add(p1)
      sel.Add(p2)
      Dim arc = Connect(p1, p2, "inflow")
      sel.Add(arc.Arcs.One)
    End Sub
  End Class
End Namespace
