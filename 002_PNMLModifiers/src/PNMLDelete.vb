' Deletes every selected element plus the virtual arcs attached to selected places. Before
' deleting, it records the subnets inside IsPlaceXor containers that hold transition arcs reached
' through the selected virtual arcs' pins, because those links are gone afterwards. It then prunes
' those subnets' source and sink transitions.
Imports PNML.Collections

Namespace PNMLModifiers
    Public Class PNMLDelete
        Inherits PNMLModifier

        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
            Return Not sel.IsEmpty
        End Function

        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            ' make sure connecting arcs of effective places (of all non-empty selectedSubnets) are deleted
            For Each ref As PNML.PNMLRefOrPlace In sel.RefOrPlaces
                For Each arc As PNML.PNMLPagePlaceArc In ref.ConnectingVirtualArcs
                    sel.Add(arc)
                Next
            Next
            ' save parent subnets of XOR-mutex arcs
            Dim selectedSubnets As PNML.Collections.PNMLNets = New PNML.Collections.PNMLNets
            For Each virtTrans As PNML.PNMLPagePlaceArc In sel.ArcsVirtual
                For Each transArc As PNML.PNMLTransPlaceArc In virtTrans.Pin.ConnectingArcsInclRefs
                    ' The cast expects each such arc's container to be a PNMLSubNet; any other
                    ' type throws InvalidCastException.
                    Dim subnet As PNML.PNMLSubNet = CType(transArc.Container, PNML.PNMLSubNet)
                    If Not selectedSubnets.Contains(subnet) AndAlso subnet.Container.IsPlaceXor Then
                        selectedSubnets.Add(transArc.Container)
                    End If
                Next
            Next
            ' delete selected elements
            For Each el As PNML.PNMLNetElement In sel
                CType(el, PNML.Deletable).Delete()
            Next
            ' Clearing leaves the selection holding no deleted elements.
            sel.Clear()
            ' delete transitions enclosing effective place (of a non-empty selectedSubnets)
            ' if no places will be left and delete parents connecting transitions
            For Each subnet As PNML.PNMLNet In selectedSubnets
                ' Subnets where One returns no place are skipped.
                Dim ePlace As PNML.PNMLPlace = subnet.place.One
                If ePlace Is Nothing Then Continue For
                Dim outTrans As IPNMLTransitionsCountableRO = ePlace.Preset
                Dim outCount As Integer = outTrans.Count
                ' The loop iterates over a clone because deleting a transition changes the place's
                ' preset.
                For Each tr As PNML.PNMLTransition In outTrans.Clone
                    ' Input-less preset transitions are deleted while outCount stays above one, so
                    ' with three such transitions two go and one stays. The postset loop mirrors
                    ' this for transitions without outputs.
                    If tr.Preset.IsEmpty AndAlso outCount > 1 Then
                        tr.Delete()
                        outCount -= 1
                    End If
                Next
                Dim inTrans As IPNMLTransitionsCountableRO = ePlace.Postset
                Dim inCount As Integer = inTrans.Count
                For Each tr As PNML.PNMLTransition In inTrans.Clone
                    If tr.Postset.IsEmpty AndAlso inCount > 1 Then
                        tr.Delete()
                        inCount -= 1
                    End If
                Next
            Next
        End Sub

    End Class
End Namespace
