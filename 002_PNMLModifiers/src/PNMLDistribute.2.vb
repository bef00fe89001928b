' Provides spacing modifiers: two stretcher combinations built from PNML1DStretcher, and
' PNMLDistribute, which evens out the gaps between rows or columns of nodes. PNMLDistribute sorts
' the selected nodes by centre along the chosen axis and treats each run of equal centres as one
' column. It measures the gap between neighbouring columns, then shifts every inner column so that
' each gap becomes the mean gap. applies and apply share _distribute; the first only asks whether
' some node would move.
Imports PNML
Imports PNML.Collections
Namespace PNMLModifiers
    Public Class PNMLAlignmentPreservingStretcher
        Inherits PNMLConditionalOrModifier
        Public Sub New()
            ' The first entry is a vertical, non-compact stretcher paired with the
            ' LayoutUtilities.WiderThanHigh condition; the second entry is a horizontal,
            ' non-compact stretcher.
            MyBase.New(New IPNMLModifier() {New PNMLSelConditionalModifier(New PNML1DStretcher(True, False), _
                                                                          AddressOf LayoutUtilities.WiderThanHigh), _
            New PNML1DStretcher(False, False)} _
            )
        End Sub
    End Class
    Public Class PNMLCompactStretcher
        Inherits PNMLConditionalOrModifier
        Public Sub New()
            ' Built the same way as the class above, but with compact set on both stretchers, so
            ' they only push elements lying within the selection's band.
            MyBase.New(New IPNMLModifier() {New PNMLSelConditionalModifier(New PNML1DStretcher(True, True), _
                                                                          AddressOf LayoutUtilities.WiderThanHigh), _
            New PNML1DStretcher(False, True)} _
            )
        End Sub
    End Class
    Public Class PNMLDistribute
        Inherits PNMLHVAdjustment
        Shared _nodesByCx As New PNMLNodeSorter(New PNMLNodeComparator(AddressOf cX))
        Shared _nodesByCy As New PNMLNodeSorter(New PNMLNodeComparator(AddressOf cY))

        Public Sub New(ByVal vertically As Boolean)
            MyBase.New(vertically)
        End Sub
        Private Shared Function nodeStart(ByVal node As PNMLNode, _
                                ByVal vertically As Boolean) As Integer
            If vertically Then
                Return node.Top
            Else
                Return node.Left
            End If
        End Function
        Private Shared Function nodeEnd(ByVal node As PNMLNode, _
                                ByVal vertically As Boolean) As Integer
            If vertically Then
                Return node.Bottom
            Else
                Return node.Right
            End If
        End Function

        Private Shared Function cX(ByVal n1 As PNMLNode, ByVal n2 As PNMLNode) As Integer
            Return n1.cX.CompareTo(n2.cX)
        End Function
        Private Shared Function cY(ByVal n1 As PNMLNode, ByVal n2 As PNMLNode) As Integer
            Return n1.cY.CompareTo(n2.cY)
        End Function

        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
            Return _distribute(sel, False)
        End Function
        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            _distribute(sel, True)
        End Sub
        ''' <summary>
        ''' With reallyDoIt False nothing moves, and the result says whether a change is needed;
        ''' with True, nodes are offset and the result says whether any node moved.
        ''' </summary>
        Private Function _distribute(ByVal sel As PNML.IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
            Dim changed As Boolean
            Dim avg As Double
            Dim distances As ArrayList
            Dim co, high, lastAt As Integer
            Dim nodesSorted As IPNMLNodesCountableRO

            If vertically Then
                nodesSorted = _nodesByCy.Sorted(sel.Nodes)
            Else
                nodesSorted = _nodesByCx.Sorted(sel.Nodes)
            End If
            ' Fewer than three nodes cannot form three columns, so there is nothing to even out.
            If nodesSorted.Count < 3 Then Return False
            high = Integer.MinValue
            lastAt = Integer.MinValue
            Dim hi, lo As Integer
            lo = Integer.MaxValue
            hi = Integer.MinValue
            distances = New ArrayList
            For Each nd As PNMLNode In nodesSorted
                co = nodeCenter(nd, vertically)
                ' A column is a run of exactly equal centres in sorted order, so centres that
                ' differ by one pixel start a new column; lo and hi track the column's extent from
                ' nodeStart to nodeEnd.
                If co = lastAt Then
                    ' still in the same column
                    lo = Math.Min(nodeStart(nd, vertically), lo)
                    hi = Math.Max(nodeEnd(nd, vertically), hi)
                Else
                    ' a new column
                    If high <> Integer.MinValue Then
                        ' high is set only once a column is finished, so the first gap is recorded
                        ' when the third column starts. Each entry is a finished column's start
                        ' minus its predecessor's end, and it is negative where the two overlap.
                        distances.Add(lo - high)
                    End If
                    high = hi
                    lastAt = co
                    lo = nodeStart(nd, vertically)
                    hi = nodeEnd(nd, vertically)
                End If
            Next
            ' No entry means fewer than three distinct columns. Otherwise the add below records
            ' the gap before the last column, giving one entry per gap.
            If distances.Count < 1 Then Return False
            distances.Add(lo - high)
            ' calculate how much distance should be added on average
            avg = 0
            For Each dist As Integer In distances
                avg += dist
            Next
            avg /= distances.Count
            '===== second pass: now we know how much average, move
            '  a column, row to the place where it should be.
            Dim running As Integer
            Dim i As Integer
            i = -1
            lastAt = Integer.MinValue
            changed = False
            For Each nd As PNMLNode In nodesSorted
                co = nodeCenter(nd, vertically)
                If co <> lastAt Then
                    ' start off a new row/column
                    lastAt = co
                    i += 1
                    If i = 0 Then
                        'ignore first column/row
                        running = 0
                    Else
                        ' running is the sum of the original gaps up to column i.
                        running += DirectCast(distances.Item(i - 1), Integer)
                    End If
                End If
                If i = 0 Then Continue For ' ignore the first column/row
                ' The last column already sits where the mean puts it, up to rounding, and in
                ' sorted order every remaining node belongs to it.
                If i = distances.Count Then Exit For ' case of last distance
                ' Moving column i by avg*i minus running makes every gap equal avg. Example: spans
                ' 0-10, 15-25 and 40-50 give gaps 5 and 15 with avg 10; the middle column has
                ' running 5 and should 10, so it moves 5 to 20-30, leaving gaps of 10 and 10.
                Dim should As Integer = Convert.ToInt32(avg * i)
                If should <> running Then
                    ' should change
                    If Not reallyDoIt Then Return True ' no need to change: we just wanted to know if applies.
                    If vertically Then
                        nd.Offset(0, should - running)
                    Else
                        nd.Offset(should - running, 0)
                    End If
                    changed = True
                End If
            Next
            Return changed
        End Function
    End Class

End Namespace
