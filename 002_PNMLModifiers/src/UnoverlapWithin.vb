Imports System.Drawing
Imports PNML

Namespace PNMLModifiers
    ''' <summary>
    ''' Trafos each node in a selection into a position at which it no longer overlaps any other element 
    ''' in the selection, by moving it down and/or to the right. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PNMLUnoverlapStretcher : Inherits PNMLModifier

#Region " Usage "

        ''' <summary>
        ''' Built once and shared by all instances. It runs the compact stretcher, restricted by
        ''' IsNode to nodes, through a per-element wrapper.
        ''' </summary>
        Private Shared theModifier As IPNMLModifier = _
            New PNMLEachElementAsSelModifier( _
                        New PNMLSelectiveModifier( _
                        New PNMLCompactStretcher(), _
                                                  AddressOf IsNode))
        Private Shared Function IsNode(ByVal elem As PNML.PNMLNetElement) As Boolean
            Return TypeOf elem Is PNML.PNMLNode
        End Function

#End Region

#Region " METHODS "
        ''' <summary>
        ''' The eminend modification works on nodes only; the arcs just resize themselves
        ''' when adjacent nodes move.
        ''' </summary>
        ''' <param name="sel">The eminent selection which context will be <paramref name="applied to "/>anyway.</param>
        ''' <returns>True iff a node in the selection moves if the modification is applied.</returns>
        ''' <remarks></remarks>
        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
            Return theModifier.Applies(sel)
        End Function

        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            theModifier.Apply(sel)
        End Sub

#End Region

    End Class


    ''' <summary>
    ''' Trafos each net element in a selection into a position at which it no longer overlaps any other element 
    ''' in the selection, by moving it down and/or to the right. This is done reclusively, starting with elements 
    ''' ordered by their center's x and then y coordinate. 
    ''' (This trafo is not perdumpotent, i.e. appliying it repeatedly propagates lower and/or to the right.)
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PNMLUnOverlapWithin : Inherits PNMLModifier
        ''' <summary>
        ''' The shared sorter orders nodes by center X, with ties broken by center Y.
        ''' </summary>
        Private Shared _nodesByCxThenCy As New PNML.Collections.PNMLNodeSorter(AddressOf cXThencY)

        Private Shared Function cXThencY(ByVal n1 As PNML.PNMLNode, _
                                   ByVal n2 As PNML.PNMLNode) As Integer
            ' For example, centers (10, 5) and (10, 3) tie on X, so (10, 3) sorts first.
            Dim res As Integer = n1.cX.CompareTo(n2.cX)
            If res = 0 Then
                res = n1.cY.CompareTo(n2.cY)
            End If
            Return res
        End Function

        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
            Return shiftToAvoidOverlap(sel, False)
        End Function

        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            shiftToAvoidOverlap(sel, True)
        End Sub


        ''' <summary>
        ''' Trafos each net element in a selection into a position at which it no longer overlaps any other element 
        ''' in the selection, by moving it down and/or to the right. This is done reclusively, starting with elements 
        ''' ordered by their center's x and then y coordinate. 
        ''' </summary>
        ''' <param name="sel">The selection that is to be unoverlapped.</param>
        ''' <param name="reallyDoIt"> A flag indicating whether eminent changes should actually
        ''' physically occur or not.</param>
        ''' <returns>If <paramref name="reallyDoIt" /> is true: true iff any element is 'shiftedToAvoidOverlap.
        ''' If <paramref name="reallyDoIt" /> is false: True iff any element WOULD be 'shiftedToAvoidOverlap  
        ''' if it were true.(i.e., if it were applied.) </returns>
        ''' <remarks></remarks>
        Private Shared Function shiftToAvoidOverlap(ByVal sel As PNML.IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
            ' A selection without a position has nothing to unoverlap.
            If Not sel.HasPosition Then Return False

            Dim otherNodes As New PNML.Collections.PNMLNodes
            'collect the selected nodes that are not hollow; they are shifted sorted by cX, then cY.

            For Each n As PNML.PNMLNode In sel.Nodes

                ' Hollow nodes are never moved and never act as obstacles here.
                If Not n.IsHollow Then otherNodes.Add(n)

            Next
            Dim applied As Boolean = False
            ' Nodes are handled left to right, then top to bottom. Each is checked against the
            ' selected nodes where they stand at that moment, so one node's shift can push later
            ' nodes further.
            For Each n As PNML.PNMLNode In _nodesByCxThenCy.Sorted(otherNodes)
                ' Starting from Point.Empty gives each node its own shift, unlike
                ' PNMLUnOverlapWithRest, which carries one shift through all nodes.
                Dim shift As Point = n.shiftFurtherDownRightRequiredToAvoidMoreThanHalfOverlapping(otherNodes, Point.Empty)
                If shift.IsEmpty = False Then
                    If reallyDoIt Then
                        n.Offset(shift.X, shift.Y)
                        applied = True
                    Else
                        ' In a dry run the first node that needs a shift settles the answer.
                        Return True
                    End If
                End If
            Next

            Return applied
        End Function


    End Class

    ''' <summary>
    ''' Trafos all net elements of a selection (collectively) to a position at which they no longer overlap more than half
    ''' with any net element not in the selection, by moving them down and/or to the right 
    ''' (also collectively). 
    ''' (This trafo is not idempotent, i.e. appliying it repeatedly propagates lower and/or to the right.)
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PNMLUnOverlapWithRest : Inherits PNMLModifier
#Region " METHODS "
        ''' <summary>
        ''' A modifier is to be applied if moving the selection, as by apply, WOULD move.
        ''' </summary>
        ''' <param name="sel">A selection which serves as a context: the nodes that are to be avoided.</param>
        ''' <returns>True iff applying this modifire to <paramref name="sel"/> is worthwhile.</returns>
        ''' <remarks></remarks>
        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
            Return shiftToAvoidOverlap(sel, False)
        End Function

        ''' <summary>
        ''' Move all selected elements (collectively) down and/or to the right until they don't overlap more than 
        ''' half with any unselected element in the same net.
        ''' </summary>
        ''' <param name="sel">The selection which serves as a context.</param>
        ''' <remarks></remarks>
        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            shiftToAvoidOverlap(sel, True)
        End Sub
#End Region

#Region " Modifier interface implementation "
        Private Shared Function shiftToAvoidOverlap( _
                                        ByVal sel As PNML.IPNMLSelectionRO, _
                                        ByVal reallyDoIt As Boolean) As Boolean
            Dim containerNet As PNML.PNMLNet = sel.Net
            ' A selection outside any net has nothing to avoid.
            If containerNet Is Nothing Then Return False

            Dim otherNodes As New PNML.Collections.PNMLNodes

            For Each n As PNML.PNMLNode In containerNet.Nodes

                ' The obstacles are the unselected, non-hollow nodes of the net. Selected nodes
                ' never block each other here.
                If Not n.IsHollow AndAlso Not sel.Contains(n) Then otherNodes.Add(n)

            Next
            Dim shift As Point = New Point(0, 0)
            For Each n As PNML.PNMLNode In sel.Nodes
                If Not n.IsHollow Then
                    ' The shift found so far is passed into each call, so the final value is one
                    ' shift for the whole selection.
                    shift = n.shiftFurtherDownRightRequiredToAvoidMoreThanHalfOverlapping(otherNodes, shift)
                End If
            Next

            If shift.IsEmpty Then Return False
            If reallyDoIt Then
                ' Every selected element, arcs and hollow nodes included, moves by the same
                ' amount, so the selection keeps its shape.
                For Each elem As PNML.PNMLNetElement In sel
                    elem.Offset(shift.X, shift.Y)
                Next
            End If

            ' Reached only with a non-empty shift, so True holds whether or not the move was
            ' performed.
            Return True
        End Function

#End Region

    End Class

End Namespace
