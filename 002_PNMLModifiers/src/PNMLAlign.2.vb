' Moves the selected nodes onto one shared centre coordinate. That coordinate is the rounded mean
' of the values nodeCenter gives for Not vertically; with vertically set, the X of each Center is
' replaced, otherwise the Y. applies reports whether those centres differ at all, and apply calls
' it first, so an already aligned selection or one with a single node is left as it is.
Imports System.Drawing
Imports PNML
Imports PNML.Collections
Namespace PNMLModifiers
    Public Class PNMLAlign
        Inherits PNMLHVAdjustment

        Public Sub New(ByVal vertically As Boolean)
            MyBase.New(vertically)
        End Sub

#Region "applies"
        ''' <summary>
        ''' Returns True as soon as a node's centre differs from the first node's centre; an empty
        ''' selection or one with a single node gives False.
        ''' </summary>
        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
            Dim coord As Integer
            Dim i As Integer = 0
            For Each node As PNMLNode In sel.Nodes
                i += 1
                If i = 1 Then
                    coord = nodeCenter(node, Not vertically)
                Else
                    If coord <> nodeCenter(node, Not vertically) Then Return True
                End If
            Next
            Return False
        End Function
#End Region

        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            If Not applies(sel) Then Return
            Dim mean As Double
            Dim result As Integer
            Dim i As Integer = 0
            ' The same enumerable is walked twice, first to compute the mean and then to move the
            ' nodes.
            Dim nodes As IPNMLNodeEnumerable = sel.Nodes
            For Each node As PNMLNode In nodes
                i += 1
                Dim coord As Integer = nodeCenter(node, Not vertically)
                ' Running mean: after i nodes mean is the mean of their centres. Centres 10, 20,
                ' 30 give 10, 15, 20.
                mean *= (1.0 * i - 1) / CDbl(i)
                mean += coord / CDbl(i)
            Next
            If i < 2 Then Return
            ' Convert.ToInt32 rounds to the nearest integer and sends halves to the even
            ' neighbour: a mean of 15.5 gives 16, and 14.5 gives 14.
            result = Convert.ToInt32(mean)
            For Each node As PNMLNode In nodes
                If vertically Then
                    node.Center = New Point(result, node.cY)
                Else
                    node.Center = New Point(node.cX, result)
                End If
            Next
        End Sub
    End Class
End Namespace
