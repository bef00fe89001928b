Namespace PNMLModifiers
    Public Class PNMLConnectHereWithType
        Inherits PNMLModifierWithPrimarySelector
        Friend _arcType As String

#Region " Constructors "
        Public Sub New(ByVal primarySelector As PNML.PNMLNetElementProvider, ByVal arcType As String)
            MyBase.new(primarySelector)
            _arcType = arcType
        End Sub

#End Region

#Region " Methods "
        ''' <summary>
        ''' Only two nodes in the same container can be connected, and neither may be a comment or
        ''' an InPage.
        ''' </summary>
        Private Function canConnect(ByVal elem As PNML.PNMLNetElement) As Boolean
            Dim prim As PNML.PNMLNetElement = Primary()
            If elem Is Nothing Or prim Is Nothing Then Return False
            If elem.Container Is prim.Container = False Then
                Return False
            End If
            If TypeOf elem Is PNML.PNMLNode = False OrElse TypeOf prim Is PNML.PNMLNode = False Then Return False
            If TypeOf elem Is PNML.PNMLComment OrElse TypeOf prim Is PNML.PNMLComment Then Return False
            If TypeOf elem Is PNML.PNMLInPage OrElse TypeOf prim Is PNML.PNMLInPage Then Return False
            If elem.Container Is prim.Container = False Then Return False
            ' When either end is a RefOrPlace, Connecting.CanConnect decides, with the RefOrPlace
            ' always passed first.
            If TypeOf elem Is PNML.PNMLRefOrPlace Then
                Return PNML.Connecting.CanConnect(CType(elem, PNML.PNMLRefOrPlace), CType(prim, PNML.PNMLNode), _arcType)
            ElseIf TypeOf prim Is PNML.PNMLRefOrPlace Then
                Return PNML.Connecting.CanConnect(CType(prim, PNML.PNMLRefOrPlace), CType(elem, PNML.PNMLNode), _arcType)
            Else
                ' not only refOrPlace ==> arcType must not be a store-type.
                Return PNML.PNMLTransPlaceArc.IsStoreType(_arcType) = False
            End If
        End Function


        Private Function connect(ByVal elem As PNML.PNMLNetElement) As PNML.IPNMLSelection
            ' An element that cannot be connected yields an empty selection in its container, so
            ' apply can add the result unconditionally.
            If canConnect(elem) = False Then Return New PNML.PNMLSelection(elem.Container)
            Dim objOfInterest As PNML.PNMLNetElement = Primary()
            If TypeOf elem Is PNML.PNMLNode = False OrElse TypeOf objOfInterest Is PNML.PNMLNode = False Then Return New PNML.PNMLSelection(elem.Container)
            ' in the absense of tokens, it is undecidable if some specific place was already 'removed' from the net 
            ' by firing of a transition, if its proclane has no tokens.If places are removed, then they chan-
            'not be re-inserted in the net unless they were removed by firing. So use Undo!!!
            'Thus adding/removing places from the net in an XOR net page just changes the extend of the plane
            ' without modifying the SEMANTICS. Many connected places can be ignored.The following is a way to
            ' circumvent this.
            'Wether a place r-ish adjacent to an XOR page is ''needed'' or not can be seen from the 'truth-script'
            ' that determines the page. If this truth script is 'idempotent' then that place can be ignored in an 
            ' XOR page by just duplicating all its store arcs from/to the adjacent u-s, as needed.
            'The adjacent transitions are added in order to circumvent the 'res' mind that sequences in 
            'xor pages belong to the same process lane tend to ''merge'' when adjacent places are added (or cross).


            Dim prim As PNML.PNMLNode = CType(objOfInterest, PNML.PNMLNode)
            Dim e As PNML.PNMLNode = CType(elem, PNML.PNMLNode)
            Dim XorPages As New PNML.Collections.PNMLPages
            ' A place-XOR page at either end gets extra handling for each arc created to it.
            If TypeOf prim Is PNML.PNMLPage AndAlso CType(prim, PNML.PNMLPage).IsPlaceXor Then XorPages.Add(CType(prim, PNML.PNMLPage))
            If TypeOf e Is PNML.PNMLPage AndAlso CType(e, PNML.PNMLPage).IsPlaceXor Then XorPages.Add(CType(e, PNML.PNMLPage))

            Dim res As PNML.IPNMLSelection

            res = PNML.Connecting.Connect(e, prim, _arcType)


            For Each a As PNML.PNMLPagePlaceArc In res.ArcsVirtual

                If XorPages.Contains(CType(a.processNode, PNML.PNMLPage)) Then

                    ' For an arc to such a page, a place from the pin's container is connected to
                    ' the pin with the same arc type.
                    Dim p As PNML.PNMLPlace = a.Pin.Container.place.One
                    PNML.Connecting.Connect(p, a.Pin, _arcType)


                    Dim transitions As New PNML.Collections.PNMLTransitions
                    Select Case _arcType
                        ' For inflow or biflow, the first transition in the place's preset whose
                        ' own preset is empty is collected. Outflow or biflow does the same with
                        ' postsets.
                        Case "inflow", "biflow" : For Each t As PNML.PNMLTransition In CType(p, PNML.PNMLRefOrPlace).Preset
                                If t.Preset.IsEmpty Then transitions.Add(t) : Exit For
                            Next
                    End Select
                    Select Case _arcType
                        Case "outflow", "biflow" : For Each t As PNML.PNMLTransition In CType(p, PNML.PNMLRefOrPlace).Postset
                                If t.Postset.IsEmpty Then transitions.Add(t) : Exit For
                            Next
                    End Select
                    ' Deletion runs over a clone, so the collection being iterated is not altered
                    ' by Delete.
                    For Each transition As PNML.PNMLTransition In CType(transitions.Clone, PNML.Collections.PNMLTransitionSequence)
                        transition.Delete()
                    Next

                End If

            Next

            ' Only the result of the first Connect is returned. The arc added to the pin is not
            ' part of it.
            Return res

        End Function

#End Region

#Region " Modifier interface "
        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
            For Each elem As PNML.PNMLNetElement In sel
                If canConnect(elem) Then Return True
            Next
            Return False
        End Function

        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)

            ' The loop runs over a clone because each connect result is added to sel inside it.
            For Each elem As PNML.PNMLNetElement In CType(sel.Clone, PNML.IPNMLSelectionRO)
                sel.AddRange(connect(elem))
            Next

        End Sub
#End Region

    End Class
End Namespace
