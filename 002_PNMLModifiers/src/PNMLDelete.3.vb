' Deletes a non-empty selection together with the virtual arcs attached to its places or
' references, then tidies the affected place-XOR subnets. Subnets are gathered before deletion,
' while the arcs still link them; afterwards, around the place returned by each net's place.One,
' transitions whose own preset (or postset) is empty are removed.
Namespace PNMLModifiers
Public Class PNMLDelete
    Inherits PNMLModifier

    Public Sub New()
    End Sub

    Default Protected Overrides ReadOnly Property applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
        Get
            Return Not sel.IsEmpty()
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
        ' Virtual arcs on selected places or references join the selection, so they are deleted
        ' too and are searched for XOR subnets below.
        For Each rp As PNML.PNMLRefOrPlace In sel.RefOrPlaces
            For Each virtualArc As PNML.PNMLPagePlaceArc In rp.ConnectingVirtualArcs
                sel.Add(virtualArc)
            Next
        Next

        ' Gathered before Delete runs, because the lookup goes through arcs that are about to be
        ' deleted.
        Dim xorNets As New PNML.Collections.PNMLNets
        For Each virtualArc As PNML.PNMLPagePlaceArc In sel.ArcsVirtual
            For Each a As PNML.PNMLTransPlaceArc In CType(virtualArc.Pin, PNML.PNMLRefOrPlace).ConnectingArcsInclRefs
                Dim subNet As PNML.PNMLSubNet = CType(a.Container, PNML.PNMLSubNet)
                If Not xorNets.Contains(subNet) AndAlso subNet.Container.IsPlaceXor Then
                    xorNets.Add(a.Container)
                End If
            Next
        Next

        For Each ne As PNML.PNMLNetElement In sel
            ne.Delete()
        Next
        ' Emptied once its elements are deleted, so the caller's selection ends up empty.
        sel.Clear()

        For Each xorNet As PNML.PNMLNet In xorNets
            Dim onePlace As PNML.PNMLPlace = xorNet.place.One
            If onePlace IsNot Nothing Then
                Dim preset As PNML.Collections.IPNMLTransitionsCountableRO = onePlace.Preset
                Dim presetCount As Integer = preset.Count()
                ' A clone is enumerated so deletions cannot disturb it; the counter keeps at least
                ' one transition, so three empty-preset transitions lose two.
                For Each tr As PNML.PNMLTransition In CType(preset.Clone(), PNML.Collections.PNMLTransitionSequence)
                    If tr.Preset.IsEmpty() AndAlso presetCount > 1 Then
                        tr.Delete()
                        presetCount -= 1
                    End If
                Next

                Dim postset As PNML.Collections.IPNMLTransitionsCountableRO = onePlace.Postset
                Dim postsetCount As Integer = postset.Count()
                For Each tr As PNML.PNMLTransition In CType(postset.Clone(), PNML.Collections.PNMLTransitionSequence)
                    If tr.Postset.IsEmpty() AndAlso postsetCount > 1 Then
                        tr.Delete()
                        postsetCount -= 1
                    End If
                Next
            End If
        Next
    End Sub
End Class
End Namespace
