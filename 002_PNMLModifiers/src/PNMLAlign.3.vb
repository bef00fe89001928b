' Lines up the selected nodes on one axis. With vertically set, nodes are compared and moved by
' their X centers, keeping Y; otherwise by Y, keeping X. applies is true once two centers differ,
' and apply moves each node's center to the rounded mean of those centers.
Imports System.Drawing
Namespace PNMLModifiers
Public Class PNMLAlign
    Inherits PNMLHVAdjustment

    Public Sub New(ByVal vertically As Boolean)
        MyBase.new(vertically)
    End Sub

    Default Protected Overrides ReadOnly Property applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
        Get
            Dim firstCenter As Integer
            Dim count As Integer = 0
            For Each n As PNML.PNMLNode In sel.Nodes
                count += 1
                If count = 1 Then
                    firstCenter = nodeCenter(n, Not MyBase.vertically)
                ElseIf firstCenter <> nodeCenter(n, Not MyBase.vertically) Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
        If Not applies(sel) Then
            Return
        End If

        Dim averageCenter As Double
        Dim count As Integer = 0
        Dim nodes As PNML.Collections.IPNMLNodeEnumerable = sel.Nodes
        For Each n As PNML.PNMLNode In nodes
            count += 1
            Dim currNodeCenter As Integer = nodeCenter(n, Not MyBase.vertically)
            ' Running mean: after k nodes it holds the mean of the first k centers, e.g. centers
            ' 10, 20, 40 give 10, then 15, then 15*2/3 + 40/3 ≈ 23.3, which CInt rounds to 23.
            averageCenter *= (count - 1) / count
            averageCenter += currNodeCenter / count
        Next
        If count < 2 Then
            Return
        End If

        Dim newCenter As Integer = CInt(averageCenter)
        For Each n As PNML.PNMLNode In nodes
            If MyBase.vertically Then
                n.Center = New Point(newCenter, n.cY)
            Else
                n.Center = New Point(n.cX, newCenter)
            End If
        Next
    End Sub
End Class
End Namespace
