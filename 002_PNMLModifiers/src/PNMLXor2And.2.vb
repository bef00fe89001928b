' Turns each selected Xor transition into a subnet through PNMLChangeToSubnet, routing the changes
' through an observable selection. When a page is added to that selection, its content is scaled
' about its center by 2 and then by 0.5. Each transition on that page is then replaced by a place
' whose arcs have the opposite flow type. Elements that the subnet change adds to or removes from
' the observable selection are mirrored in sel.
Imports System.Drawing
Imports PNML
Imports PNML.Collections
Imports PNMLUtilities

Namespace PNMLModifiers
  Public Class PNMLXor2And
    Inherits PNMLModifier

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      For Each tr In sel.Transitions
        If tr.IsXor Then Return True
      Next
      Return False
    End Function

    Private Sub interjectPlace(ByVal elem As PNMLNetElement)
      If Not TypeOf elem Is PNMLPage Then Return
      Dim n = CType(elem, PNMLPage).net
      Static u As PNMLLinearlyTransform = _
            New PNMLLinearlyTransformCentered( _
                PNMLLinearlyTransform.ScaleBy(New PointF(2, 2)))
      u.Apply(n.ContentAsSelection)
      Static x As PNMLLinearlyTransform = _
            New PNMLLinearlyTransformCentered( _
                PNMLLinearlyTransform.ScaleBy(New PointF(0.5, 0.5)))
      x.Apply(n.ContentAsSelection)
      ' Loops over a clone because each transition is deleted inside the loop.
      For Each tr In CType(n.trans, IPNMLTransitionsRO).Clone
        ' transition has become of And-Place
        Dim ap = New PNMLPlace(False, False, tr.Center, PNMLRefOrPlace.DefaultSize, tr.Container)
        For Each arc As PNMLTransPlaceArc In tr.ConnectingArcs
          Dim tpflow As String = arc.FullType
          ' The new place becomes case sensitive if any neighbouring place is.
          If arc.placeNode.MyPlace.IsCaseSensitive Then ap.IsCaseSensitive = True
          Connect(arc.placeNode, ap, PNMLTransPlaceArc.OppositeFullType(tpflow))
        Next
        tr.Delete()
      Next
    End Sub

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      Dim obs As New PNMLObservableSelection(sel.Net)
      AddHandler obs.Adding, AddressOf interjectPlace
      AddHandler obs.Removing, AddressOf sel.Remove
      Static r As New PNMLChangeToSubnet
      For Each tr In sel.Transitions
        If tr.IsXor Then
          ' Removing is detached during Clear so that elements dropped from the previous round
          ' stay in sel.
          RemoveHandler obs.Removing, AddressOf sel.Remove
          obs.Clear()
          AddHandler obs.Removing, AddressOf sel.Remove
          AddHandler obs.Adding, AddressOf interjectPlace
          obs.Add(tr)
          RemoveHandler obs.Adding, AddressOf interjectPlace
          AddHandler obs.Adding, AddressOf sel.Add
          r.Apply(obs)
        End If
      Next
    End Sub

  End Class

End Namespace
