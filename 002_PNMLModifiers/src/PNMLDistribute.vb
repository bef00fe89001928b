' Spaces the selected nodes along one axis so the empty gaps between neighbours become equal,
' while the first and last positions stay fixed. Nodes are sorted by center, and nodes sharing a
' center act as one group spanning their combined extent. A second pass shifts each inner group so
' the sum of gaps before it equals a multiple of the average gap. applies runs the same routine
' without moving anything.
Imports PNML
Imports PNML.Collections
Imports PNMLUtilities

Namespace PNMLModifiers
    Public Class PNMLDistribute
        Inherits PNMLHVAdjustment

        Public Sub New(ByVal vertically As Boolean)
            MyBase.New(vertically)
        End Sub

        Private Shared Function nodeStart(ByVal node As PNMLNode, ByVal vertically As Boolean) As Integer
            Dim result As Integer
            If vertically Then result = node.Top Else result = node.Left
            Return result
        End Function

        Private Shared Function nodeEnd(ByVal node As PNMLNode, ByVal vertically As Boolean) As Integer
            Dim result As Integer
            If vertically Then result = node.Bottom Else result = node.Right
            Return result
        End Function

        Private Shared Function cX(ByVal n1 As PNMLNode, ByVal n2 As PNMLNode) As Integer
            Return n1.cX.CompareTo(n2.cX)
        End Function

        ''' <summary>
        ''' These sorters are shared by every instance; vertical distribution orders nodes by center
        ''' Y and horizontal by center X.
        ''' </summary>
        Private Shared ReadOnly _nodesByCx As PNMLNodeSorter = New PNMLNodeSorter(New PNMLNodeComparator(AddressOf cX))

        Private Shared Function cY(ByVal n1 As PNMLNode, ByVal n2 As PNMLNode) As Integer
            Return n1.cY.CompareTo(n2.cY)
        End Function

        Private Shared ReadOnly _nodesByCy As PNMLNodeSorter = New PNMLNodeSorter(New PNMLNodeComparator(AddressOf cY))

        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            Return _distribute(sel, False)
        End Function

        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            _distribute(sel, True)
        End Sub

        Private Function _distribute(ByVal sel As IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
            Dim lSorted As IPNMLNodesCountableRO
            If vertically Then
                lSorted = _nodesByCy.Sorted(sel.Nodes)
            Else
                lSorted = _nodesByCx.Sorted(sel.Nodes)
            End If
            ' With fewer than three nodes there is nothing between the ends to move.
            If lSorted.Count < 3 Then Return False
            Dim lLastGapEnd As Integer = Integer.MinValue
            Dim lLastPos As Integer = Integer.MinValue
            Dim lNowMin As Integer = Integer.MaxValue
            Dim lNowMax As Integer = Integer.MinValue
            Dim lGaps As New ArrayList
            Dim p As Integer
            For Each node As PNMLNode In lSorted
                p = nodeCenter(node, vertically)
                If p = lLastPos Then
                    lNowMin = Math.Min(nodeStart(node, vertically), lNowMin)
                    lNowMax = Math.Max(nodeEnd(node, vertically), lNowMax)
                Else
                    ' Each gap is recorded one group late, when the next group starts. At that
                    ' point lNowMin still holds the finished group's start, and lLastGapEnd holds
                    ' the end of the group before it.
                    If lLastGapEnd <> Integer.MinValue Then
                        lGaps.Add(lNowMin - lLastGapEnd)
                    End If
                    lLastGapEnd = lNowMax
                    lLastPos = p
                    lNowMin = nodeStart(node, vertically)
                    lNowMax = nodeEnd(node, vertically)
                End If
            Next
            ' Having no gap here means fewer than three distinct center positions; the final gap
            ' is appended after the loop.
            If lGaps.Count < 1 Then Return False
            lGaps.Add(lNowMin - lLastGapEnd)
            Dim totalSpace As Double = 0
            For Each gapSize As Integer In lGaps
                totalSpace += gapSize
            Next
            totalSpace /= lGaps.Count
            Dim gapNr As Integer = -1
            lLastPos = Integer.MinValue
            Dim total As Integer
            Dim result As Boolean = False
            For Each node As PNMLNode In lSorted
                p = nodeCenter(node, vertically)
                If p <> lLastPos Then
                    gapNr += 1
                    lLastPos = p
                    If gapNr = 0 Then
                        total = 0
                    Else
                        ' total sums the original gaps before this group, so offsetting by
                        ' expectedTotal minus total places it as if every earlier gap were the
                        ' average. For extents 0-10, 30-40 and 50-60, the gaps are 20 and 10 and
                        ' the average is 15, so the middle group moves from 30 to 25.
                        total += CInt(lGaps(gapNr - 1))
                    End If
                End If
                If gapNr <> 0 Then
                    ' The last group marks the far end and is never moved.
                    If gapNr = lGaps.Count Then Exit For
                    Dim expectedTotal As Integer = Convert.ToInt32(totalSpace * gapNr)
                    If expectedTotal <> total Then
                        If Not reallyDoIt Then Return True
                        If vertically Then
                            node.Offset(0, expectedTotal - total)
                        Else
                            node.Offset(expectedTotal - total, 0)
                        End If
                        result = True
                    End If
                End If
            Next
            Return result
        End Function

    End Class
End Namespace
