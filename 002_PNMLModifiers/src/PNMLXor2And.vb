' Replaces each xor transition in the selection by a subnet whose page has every transition turned
' into a place, wired with the opposite arc types. apply routes additions made while building the
' subnet through an observable selection. Its Adding handler runs interjectPlace on new pages, and
' its Removing handler relays removals to the caller's selection. The order of handler changes
' inside the loop decides which of these fire.
Imports System.Drawing

Namespace PNMLModifiers
' Maps xor splits/joins tot splits/joins with intermediate places.

Public Class PNMLXor2And
    Inherits PNMLModifier

    Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean

        Dim t As PNML.PNMLTransition

        For Each t In sel.Transitions
            If t.IsXor Then Return True
        Next

        Return False

    End Function

    Private Sub interjectPlace(ByVal elem As PNML.PNMLNetElement)

        If Not TypeOf elem Is PNML.PNMLPage Then Return
        Dim page As PNML.PNMLPage = DirectCast(elem, PNML.PNMLPage)
        Dim net As PNML.PNMLNet = page.net

        ' Scaling by 2 and then by 0.5 about the centre leaves the net at its original size
        ' overall.
        Static splitterL2R As IPNMLModifier = New PNMLLinearlyTransformCentered( _
         PNMLLinearlyTransform.ScaleBy(New PointF(2.0F, 2.0F)))
        splitterL2R.Apply(net.ContentAsSelection())

        Static splitterR2L As IPNMLModifier = New PNMLLinearlyTransformCentered( _
         PNMLLinearlyTransform.ScaleBy(New PointF(0.5F, 0.5F)))
        splitterR2L.Apply(net.ContentAsSelection())

        Dim newPlace As PNML.PNMLPlace
        Dim tpArc As PNML.PNMLTransPlaceArc
        Dim type As String

        Dim t As PNML.PNMLTransition

        ' The list is cloned because each transition is deleted inside the loop. Each transition
        ' becomes a place at its centre, in the same container, connected to its former
        ' neighbours.
        For Each t In net.trans.Clone()

            newPlace = New PNML.PNMLPlace(False, False, t.Center, PNML.PNMLRefOrPlace.DefaultSize, t.Container)

            For Each tpArc In t.ConnectingArcs

                type = tpArc.FullType

                ' The new place becomes case sensitive if any connected place is.
                If tpArc.placeNode.MyPlace.IsCaseSensitive Then
                    newPlace.IsCaseSensitive = True
                End If

                PNML.Connecting.Connect(tpArc.placeNode, newPlace, PNML.PNMLTransPlaceArc.OppositeFullType(type))

            Next tpArc

            t.Delete()

        Next t

    End Sub

    Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)

        Dim newSel As New PNML.PNMLObservableSelection(sel.Net)
        ' New additions to the selection are split and the intermediate place(s) added
        AddHandler newSel.Adding, _
          New PNML.PNMLObservableSelection.AddingEventHandler(AddressOf Me.interjectPlace)
        ' Deletions are relayed to the originial selection
        AddHandler newSel.Removing, New PNML.PNMLObservableSelection.RemovingEventHandler(AddressOf sel.Remove)

        Static mkSubnet As IPNMLModifier = New PNMLChangeToSubnet()

        Dim t As PNML.PNMLTransition

        For Each t In sel.Transitions
            If t.IsXor Then
                ' Clear
                RemoveHandler newSel.Removing, New PNML.PNMLObservableSelection.RemovingEventHandler(AddressOf sel.Remove)
                newSel.Clear()
                AddHandler newSel.Removing, New PNML.PNMLObservableSelection.RemovingEventHandler(AddressOf sel.Remove)
                ' Add
                AddHandler newSel.Adding, New PNML.PNMLObservableSelection.AddingEventHandler(AddressOf Me.interjectPlace)
                ' interjectPlace ignores transitions, so adding t only seeds the selection. After
                ' this, additions are also forwarded to sel.
                newSel.Add(t)
                RemoveHandler newSel.Adding, New PNML.PNMLObservableSelection.AddingEventHandler(AddressOf Me.interjectPlace)
                AddHandler newSel.Adding, New PNML.PNMLObservableSelection.AddingEventHandler(AddressOf sel.Add)
                ' All additions through the net elements selection glommed onto the subnet by default
                mkSubnet.Apply(newSel)
            End If
        Next t

    End Sub

End Class  ' PNMLXor2And
End Namespace
