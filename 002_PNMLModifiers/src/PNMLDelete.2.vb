' Deletes a selection together with the virtual arcs of its places, then tidies the XOR subnets
' reached through those arcs by removing transitions without input or output that give the XOR
' place surplus alternatives. The subnets are gathered before any deletion, since afterwards the
' arcs leading to them are gone.
Imports PNML
Imports PNML.Collections

Namespace PNMLModifiers
''' <summary>
''' Deletes the selection, including the virtual arcs of its places, and removes surplus
''' transitions without input or output around the places of affected XOR subnets.
''' </summary>
Public Class PNMLDelete : Inherits PNMLModifier
    Public Sub New()
    End Sub

    Default Protected Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            Return Not sel.IsEmpty()
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
        ' Virtual arcs are added to the selection first, so they are both deleted and used below
        ' to find the affected subnets.
        For Each refOrPlace As PNMLRefOrPlace In sel.RefOrPlaces
            For Each virtualArc As PNMLPagePlaceArc In refOrPlace.ConnectingVirtualArcs
                sel.Add(virtualArc)
            Next
        Next
        Dim xorNets As New PNMLNets()
        For Each virtualArc As PNMLPagePlaceArc In sel.ArcsVirtual
            For Each arc As PNMLTransPlaceArc In virtualArc.Pin.ConnectingArcsInclRefs
                ' DirectCast expects every arc on the pin to sit in a PNMLSubNet. Each subnet is
                ' collected once, and only when its container is flagged as a place XOR.
                Dim subNet As PNMLSubNet = DirectCast(arc.Container, PNMLSubNet)
                If Not xorNets.Contains(subNet) AndAlso subNet.Container.IsPlaceXor Then
                    xorNets.Add(arc.Container)
                End If
            Next
        Next
        For Each el As PNMLNetElement In sel
            el.Delete()
        Next
        ' sel is emptied because its elements no longer exist.
        sel.Clear()
        For Each xorNet As PNMLNet In xorNets
            Dim xorPlace As PNMLPlace = xorNet.place.One
            If xorPlace IsNot Nothing Then
                ' Transitions with an empty preset are deleted from the XOR place's preset while
                ' presetCount stays above one, so at least one transition remains. The preset is
                ' cloned before iterating because deletion changes it, and the postset is handled
                ' the same way with empty postsets.
                Dim preset As IPNMLTransitionsCountableRO = xorPlace.Preset
                Dim presetCount As Integer = preset.Count()
                For Each tr As PNMLTransition In preset.Clone()
                    If tr.Preset.IsEmpty() AndAlso presetCount > 1 Then
                        tr.Delete()
                        presetCount -= 1
                    End If
                Next
                Dim postset As IPNMLTransitionsCountableRO = xorPlace.Postset
                Dim postsetCount As Integer = postset.Count()
                For Each tr As PNMLTransition In postset.Clone()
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
