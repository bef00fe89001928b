' Spreads apart the selection's own non-hollow nodes so that none overlaps another selected node
' by more than half. Nodes are visited in order of centre X, then centre Y. Each is moved by the
' shift it needs against the whole set. Because that set holds the same node objects, later nodes
' are checked against positions that have already moved. applies stops at the first node that
' would need a shift.
Imports System.Drawing
Imports PNML
Imports PNML.Collections
Imports Drawing.HitTesting

Namespace PNMLModifiers
Public Class PNMLUnOverlapWithin
    Inherits PNMLModifier

    Private Shared ReadOnly _nodesByCxThenCy As New PNMLNodeSorter(AddressOf cXThencY)
    Private Shared Function cXThencY(ByVal n1 As PNMLNode, ByVal n2 As PNMLNode) As Integer
        ' Orders nodes by centre X and breaks ties by centre Y: (10,5) comes before (10,8), which
        ' comes before (12,0).
        Dim answer As Integer = n1.cX.CompareTo(n2.cX)
        If answer = 0 Then answer = n1.cY.CompareTo(n2.cY)
        Return (answer)
    End Function


    Private Shared Function shiftToAvoidOverlap(ByVal sel As IPNMLSelectionRO _
                                                , ByVal reallyDoIt As Boolean _
                                               ) As Boolean
        ' A selection without a position has nothing to separate, so both applies and apply report
        ' False.
        If Not sel.HasPosition Then Return (False)

        Dim copyOfNodes As New PNMLNodes
        For Each n As PNMLNode In sel.Nodes
            If n.IsHollow Then Continue For
            copyOfNodes.Add(n)
        Next
        Dim answer As Boolean = False
        For Each n As PNMLNode In _nodesByCxThenCy.Sorted(copyOfNodes)
            ' Each call starts from an empty shift, so a node's move depends only on its own
            ' overlaps, not on the shifts of earlier nodes.
            Dim upwardOffset As Point = n.ShiftFurtherDownRightRequiredToAvoidMoreThanHalfOverlapping(copyOfNodes, Point.Empty)
            If Not upwardOffset.IsEmpty Then
                If reallyDoIt Then
                    n.Offset(upwardOffset.X, upwardOffset.Y)
                    answer = True
                Else
                    Return (True)
                End If
            End If
        Next
        Return (answer)
    End Function

    Protected Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            Return shiftToAvoidOverlap(sel, False)
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
        shiftToAvoidOverlap(sel, True)
    End Sub
End Class
End Namespace
