Imports System.Drawing
Imports PNML
Imports PNML.Collections
Namespace PNMLModifiers
    ''' <summary>
    ''' Puts all selected nodes on one common centre line: vertically gives them one x (a column),
    ''' otherwise one y (a row).
    ''' </summary>
    Public Class PNMLAlign
        Inherits PNMLHVAdjustment

        Public Sub New(ByVal vertically As Boolean)
            MyBase.New(vertically)
        End Sub

#Region "applies"
        ''' <summary>
        ''' True only while at least two nodes differ on that coordinate, so a single node or an
        ''' already aligned set is left alone.
        ''' </summary>
        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
            Dim coO As Integer
            Dim i As Integer = 0
            For Each node As PNMLNode In sel.Nodes
                i += 1
                If i = 1 Then
                    coO = nodeCenter(node, Not vertically)
                Else
                    If coO <> nodeCenter(node, Not vertically) Then Return True
                End If
            Next
            Return False
        End Function
#End Region

        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            If Not applies(sel) Then Return
            Dim resO As Double
            Dim result As Integer
            Dim i As Integer = 0
            Dim nodes As IPNMLNodeEnumerable = sel.Nodes
            For Each node As PNMLNode In nodes
                i += 1
                Dim coO As Integer = nodeCenter(node, Not vertically)
                ' Running mean: after i nodes resO is the mean of their centres. Centres 10, 20,
                ' 30 give 10, 15, 20.
                resO *= (1.0 * i - 1) / CDbl(i)
                resO += coO / CDbl(i)
            Next
            If i < 2 Then Return
            ' Convert.ToInt32 rounds halves to even: 12.5 becomes 12.
            result = Convert.ToInt32(resO)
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
