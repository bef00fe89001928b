' Interjects a fresh copy of a randomly chosen non-store place between that place and the
' transitions it feeds. The copy takes over what each outgoing arc consumes and is fed from the
' original by a new arc. allChannels and applies use the same store filter, so apply runs only
' when such a candidate exists.
Namespace PNMLModifiers

Public Class PNMLTransitionInterjection
    Inherits PNMLModifier


    Private Shared Function allChannels(ByVal sel As PNML.IPNMLSelection) As PNML.Collections.IPNMLPlacesRO

        Dim places As New PNML.Collections.PNMLPlaces()
        Dim pla As PNML.PNMLPlace

        For Each pla In sel.Places

            If pla.IsStore Then Continue For

            places.Add(pla)

        Next pla

        Return places

    End Function

    Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean

        Dim pla As PNML.PNMLPlace

        For Each pla In sel.Places

            If pla.IsStore Then Continue For

            Return True

        Next pla

        Return False

    End Function

    Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)

        Dim channel As PNML.PNMLPlace = allChannels(sel).Any(rndGen)

        If channel Is Nothing Then Return

        ' Interject a new place which
        ' sucks in all the tokens off the channel place

        Dim channelElements As New PNML.Collections.PNMLNetElements()
        channelElements.Add(channel)
        Dim newChannel As PNML.PNMLPlace = DirectCast(channel.Container.CopyFrom( _
           channelElements).Of(channel), PNML.PNMLPlace)
        ' The copy starts empty, so tokens already on the channel must first pass through the
        ' connecting arc before the transitions can consume them.
        newChannel.Marking.Clear()

        Dim oldOutflows As New PNML.Collections.PNMLTransPlaceArcs()
        Dim outflow As PNML.PNMLTransPlaceArc
        Dim newOutflow As PNML.PNMLTransPlaceArc
        Dim delOutflow As PNML.PNMLTransPlaceArc

        For Each outflow In channel.OutputArcsWithVirtual

            newOutflow = PNML.Connecting.Connect(newChannel, outflow.transNode, "inflow").Arcs.One
            newOutflow.SetNrTokensConsumed(outflow.NrTokensConsumed)

            ' Example: an arc consuming 2 and producing 0 moves wholly to the copy and is deleted;
            ' an arc consuming 1 and producing 1 keeps only its production of 1.
            If outflow.NrTokensProduced = 0 Then

                oldOutflows.Add(outflow)

                ' Prevent deleting ex-test arcs
            Else
                outflow.SetNrTokensConsumed(0)
            End If

        Next outflow

        ' Deletion is deferred so that arcs are not removed from OutputArcsWithVirtual while it is
        ' being enumerated.
        For Each delOutflow In oldOutflows
            delOutflow.Delete()
        Next delOutflow

        sel.AddRange(PNML.Connecting.Connect(channel, newChannel, "outflow"))

    End Sub

End Class


End Namespace
