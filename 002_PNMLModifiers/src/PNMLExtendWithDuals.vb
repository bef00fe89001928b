Imports PNML

Namespace PNMLModifiers
    ''' <summary>
    ''' Creates nodes that are duals to each trans or r-ish place in the selection, and connects it to it.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PNMLExtendWithDuals : Inherits PNMLModifier
        ''' <summary>
        ''' The connector reads its primary element through Current, so _current must be set before
        ''' each Execute.
        ''' </summary>
        Dim _connector As New PNMLAddedOrOriginal( _
                    New PNMLConnectHere(AddressOf Current))
        Private _current As PNML.PNMLNetElement

#Region " METHODS "

        Private Function Current() As PNML.PNMLNetElement
            Return _current
        End Function
#Region " Modifier interface "

        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
            For Each n As PNML.PNMLNode In sel.Nodes
                If TypeOf n Is PNML.PNMLTransition OrElse TypeOf n Is PNML.PNMLRefOrPlace Then Return True
            Next
            Return False
        End Function
        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)

            Dim onlyCreated As PNML.IPNMLSelection = New PNML.PNMLSelection(sel.Net)
            For Each node As PNML.PNMLNode In sel.Nodes
                If TypeOf node Is PNML.PNMLTransition OrElse TypeOf node Is PNML.PNMLRefOrPlace Then
                    ' Set per node just before the connector runs, so the connector sees this node
                    ' as its primary.
                    _current = node
                    For Each elem As PNML.PNMLNetElement In _connector.Execute(New PNML.PNMLSelection(node))
                        If TypeOf elem Is PNML.PNMLArc Then
                            Dim a As PNML.PNMLArc = CType(elem, PNML.PNMLArc)
                            ' A node may be connected to the same dual node more than
                            ' once through different arcs (being originaly connected)
                            If a.targetNode Is node Then
                                ' Arcs ending at the node are deleted, so only the arcs leaving it
                                ' are kept.
                                a.Delete()
                            Else
                                onlyCreated.Add(a)
                            End If
                        Else
                            onlyCreated.Add(elem)
                        End If
                    Next
                End If
            Next
            ' The selection is replaced by the created elements only, so the original nodes are no
            ' longer selected.
            sel.Clear()
            sel.AddRange(onlyCreated)

        End Sub
#End Region

#End Region

    End Class

End Namespace
