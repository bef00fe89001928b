' Lines up the selected nodes by moving each one's center across the chosen axis to the rounded
' mean of those coordinates. A vertical alignment sets every X, and a horizontal one sets every Y.
Imports System.Drawing
Imports PNML

Namespace PNMLModifiers
    Public Class PNMLAlign
        Inherits PNMLHVAdjustment

        Public Sub New(ByVal vertically As Boolean)
            MyBase.New(vertically)
        End Sub

        ''' <summary>
        ''' Returns true as soon as any node's cross-axis center differs from the first node's, so
        ''' empty or single-node selections never apply.
        ''' </summary>
        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            Dim firstSpecial As Integer
            Dim counter As Integer = 0
            For Each anchor As PNMLNode In sel.Nodes
                counter += 1
                If counter = 1 Then
                    firstSpecial = nodeCenter(anchor, Not vertically)
                ElseIf firstSpecial <> nodeCenter(anchor, Not vertically) Then
                    Return True
                End If
            Next
            Return False
        End Function

        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            If Not applies(sel) Then Return
            Dim doubleSpecial As Double
            Dim special As Integer
            Dim counter As Integer = 0
            Dim nodes As PNML.Collections.IPNMLNodeEnumerable = sel.Nodes
            For Each node As PNMLNode In nodes
                counter += 1
                Dim lSpecial As Integer = nodeCenter(node, Not vertically)
                ' This keeps a running mean without knowing the count in advance: values 10, 20,
                ' 30 take it to 10, then 15, then 20.
                doubleSpecial *= (counter - 1) / counter
                doubleSpecial += lSpecial / counter
            Next
            If counter < 2 Then Return
            ' Convert.ToInt32 rounds halves to the even integer, so a mean of 12.5 becomes 12.
            special = Convert.ToInt32(doubleSpecial)
            For Each node As PNMLNode In nodes
                If vertically Then
                    node.Center = New Point(special, node.cY)
                Else
                    node.Center = New Point(node.cX, special)
                End If
            Next
        End Sub

    End Class
End Namespace
