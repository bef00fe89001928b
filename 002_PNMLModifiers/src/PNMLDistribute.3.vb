' Spreads the selected nodes along one axis so the space between neighbours becomes equal. Nodes
' are sorted by center on that axis (Y when vertically, X otherwise); nodes sharing a center form
' one slot covering their combined extent. A first pass measures the gap between each pair of
' consecutive slots, and a second moves every slot except the first and last by the difference
' between its target offset and the gaps before it. applies runs the same routine without moving
' anything and stops at the first node that would move.
Imports _Nets = PNML.Collections


Namespace PNMLModifiers
Public Class PNMLDistribute
    Inherits PNMLHVAdjustment

    Private Shared ReadOnly _nodesByCx As New _Nets.PNMLNodeSorter(New _Nets.PNMLNodeComparator(AddressOf cX))
    Private Shared ReadOnly _nodesByCy As New _Nets.PNMLNodeSorter(New _Nets.PNMLNodeComparator(AddressOf cY))

    Public Sub New(ByVal vertically As Boolean)
        MyBase.new(vertically)
    End Sub


    Private Shared Function nodeStart(ByVal node As PNML.PNMLNode, ByVal vertically As Boolean) As Integer
        If vertically Then
            Return node.Top
        Else
            Return node.Left
        End If
    End Function

    Private Shared Function nodeEnd(ByVal node As PNML.PNMLNode, ByVal vertically As Boolean) As Integer
        If vertically Then
            Return node.Bottom
        Else
            Return node.Right
        End If
    End Function

    Private Shared Function cX(ByVal n1 As PNML.PNMLNode, ByVal n2 As PNML.PNMLNode) As Integer
        Return n1.cX.CompareTo(n2.cX)
    End Function

    Private Shared Function cY(ByVal n1 As PNML.PNMLNode, ByVal n2 As PNML.PNMLNode) As Integer
        Return n1.cY.CompareTo(n2.cY)
    End Function

    Default Protected Overrides ReadOnly Property applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
        Get
            Return _distribute(sel, False)
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
        _distribute(sel, True)
    End Sub

    Private Function _distribute(ByVal sel As PNML.IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
        Dim nodesSortedByC As PNML.Collections.IPNMLNodesCountableRO
        If MyBase.vertically Then
            nodesSortedByC = _nodesByCy.Sorted(sel.Nodes)
        Else
            nodesSortedByC = _nodesByCx.Sorted(sel.Nodes)
        End If

        If nodesSortedByC.Count < 3 Then
            Return False
        End If

        ' MinValue marks "no slot yet": the first slot change copies the unset slot end into
        ' prevEnd, so the first gap is only recorded at the third distinct center.
        Dim prevEnd As Integer = Integer.MinValue
        Dim prevNodeCenter As Integer = Integer.MinValue

        Dim currNodeSlotStart = Integer.MaxValue
        Dim currNodeSlotEnd = Integer.MinValue

        Dim gaps As New ArrayList

        ' Compute gaps 
        For Each n As PNML.PNMLNode In nodesSortedByC
            Dim currNodeCenter = nodeCenter(n, MyBase.vertically)

            If currNodeCenter = prevNodeCenter Then
                currNodeSlotStart = Math.Min(nodeStart(n, MyBase.vertically), currNodeSlotStart)
                currNodeSlotEnd = Math.Max(nodeEnd(n, MyBase.vertically), currNodeSlotEnd)
            Else
                If prevEnd <> Integer.MinValue Then
                    gaps.Add(currNodeSlotStart - prevEnd)
                End If
                prevEnd = currNodeSlotEnd
                prevNodeCenter = currNodeCenter
                currNodeSlotStart = nodeStart(n, MyBase.vertically)
                currNodeSlotEnd = nodeEnd(n, MyBase.vertically)
            End If
        Next
        ' Fewer than three distinct centers leave nothing to spread; the gap before the final slot
        ' is added after the loop.
        If gaps.Count < 1 Then
            Return False
        End If
        gaps.Add(currNodeSlotStart - prevEnd)

        Dim averageGap As Double = 0
        For Each iGap As Integer In gaps
            averageGap += iGap
        Next
        averageGap /= gaps.Count

        Dim gain As Integer
        Dim i As Integer = -1
        prevNodeCenter = Integer.MinValue
        Dim bChanged = False
        ' Offset nodes so as to have equal gaps 
        For Each n As PNML.PNMLNode In nodesSortedByC
            Dim currNodeCenter = nodeCenter(n, MyBase.vertically)
            If currNodeCenter <> prevNodeCenter Then
                i += 1 '  Index of Gap
                prevNodeCenter = currNodeCenter
                If i = 0 Then
                    gain = 0
                Else
                    gain += CInt(gaps(i - 1))
                End If
            End If

            ' The first slot and the last slot (index gaps.Count) are the fixed ends.
            If i = 0 Then
                Continue For
            ElseIf i = gaps.Count Then
                Exit For
            End If

            ' gain is the total of the gaps before slot i, so moving by averageGap * i minus gain
            ' makes each gap equal to the mean. Example: slots [0,10], [15,25], [40,50] give gaps
            ' 5 and 15, mean 10; slot 1 moves by 10 - 5 = 5 to [20,30], and the last slot stays.
            Dim newPos As Integer = CInt(averageGap * i)
            If newPos = gain Then
                Continue For
            End If
            If Not reallyDoIt Then
                Return True
            End If
            If MyBase.vertically Then
                n.Offset(0, newPos - gain)
            Else
                n.Offset(newPos - gain, 0)
            End If
            bChanged = True
        Next
        Return bChanged
    End Function
End Class
End Namespace
