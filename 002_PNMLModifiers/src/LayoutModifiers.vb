' Provides layout modifiers that move and resize the elements of a selection. They align node
' centers on one line, apply a 2D matrix to node corners or centers and arc support points, push
' the rest of the net aside to make room, and space groups of nodes evenly. Each modifier answers
' applies with the same computation it uses in apply, often through one routine with a reallyDoIt
' flag, so a dry run reports whether anything would change without moving anything.
' PNMLHVAdjustment supplies the vertically flag and nodeCenter helper that the align, stretch and
' distribute modifiers build on, and the two stretcher classes combine PNML1DStretcher instances.
Imports System.Drawing
Imports PNML
Imports PNML.Collections

Namespace PNMLModifiers
''' <summary>
''' Alignment of nodes in the selection relative to a common center line.
''' </summary>
Public Class PNMLAlign : Inherits PNMLHVAdjustment
    ''' <summary>
    ''' A PNMLAlign modifier to align horizontally or vertically.
    ''' </summary>
    ''' <param name="vertically">Align vertically or horizontally?</param>
    Public Sub New(ByVal vertically As Boolean)
        MyBase.New(vertically)
    End Sub
    ''' <summary>
    ''' Compares each node's center on the cross axis (X when aligning vertically, Y otherwise) with
    ''' the first node's center and returns true as soon as one differs. An empty, single-node or
    ''' already aligned selection therefore reports false.
    ''' </summary>
    Default Protected Overrides ReadOnly Property applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
        Get
            Dim firstCenter As Integer
            Dim counter As Integer = 0
            For Each n As PNMLNode In sel.Nodes
                counter += 1
                If counter = 1 Then
                    firstCenter = nodeCenter(n, Not vertically)
                Else
                    If firstCenter <> nodeCenter(n, Not vertically) Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Get
    End Property
    Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
        If Not applies(sel) Then Return
        Dim averageCoord As Double
        Dim commonCoord As Integer

        Dim counter As Integer = 0
        For Each n As PNMLNode In sel.Nodes
            counter += 1
            Dim thisCoord As Integer = nodeCenter(n, Not vertically)
            ' Keeps a running mean without a sum: after k nodes the old mean is scaled by (k-1)/k
            ' and thisCoord/k is added. Centers 10, 20 and 30 give 10, then 10*0.5+10=15, then
            ' 15*2/3+10=20.
            averageCoord *= (counter - 1) / counter
            averageCoord += thisCoord / counter
        Next
        ' Fewer than two nodes leave nothing to align; applies already returns false in that case.
        If counter < 2 Then Return
        ' Convert.ToInt32 rounds to the nearest integer and sends halves to the even neighbour, so
        ' a mean of 12.5 becomes 12.
        commonCoord = Convert.ToInt32(averageCoord)
        For Each n As PNMLNode In sel.Nodes
            ' Only the cross-axis coordinate is replaced and the other center coordinate is kept.
            ' Nodes slide onto a shared vertical line (same X) or a shared horizontal line (same
            ' Y).
            If vertically Then
                n.Center = New Point(commonCoord, n.cY)
            Else
                n.Center = New Point(n.cX, commonCoord)
            End If
        Next
    End Sub
End Class
''' <summary>
''' Linear transform of the positions in a selection by a matrix, e.g. a horizontal or vertical flip,
''' a rotation or a scaling (linear algebra of R^n in DIM = 2 here).
''' </summary>
Public Class PNMLLinearlyTransform : Inherits PNMLModifier
    ''' <summary>
    ''' The three-point constructor maps the unit square's upper-left, upper-right and lower-left
    ''' corners to (1,0), (0,0) and (1,1), so x becomes 1-x and y is unchanged. As a Static local,
    ''' one instance is built once and returned on every call, so a change made by one caller
    ''' persists for later ones.
    ''' </summary>
    Public Shared ReadOnly Property HorizontalFlip() As System.Drawing.Drawing2D.Matrix
        Get
            Static m As System.Drawing.Drawing2D.Matrix _
                = New System.Drawing.Drawing2D.Matrix(New Rectangle(0, 0, 1, 1), New Point() _
                        {New Point(1, 0), _
                         New Point(0, 0), _
                         New Point(1, 1)})
            Return m
        End Get
    End Property
    ''' <summary>
    ''' Maps (0,0), (1,0) and (0,1) to (0,1), (1,1) and (0,0), so y becomes 1-y and x is unchanged;
    ''' this is also one shared Static instance.
    ''' </summary>
    Public Shared ReadOnly Property VerticalFlip() As System.Drawing.Drawing2D.Matrix
        Get
            Static m As System.Drawing.Drawing2D.Matrix _
                = New System.Drawing.Drawing2D.Matrix(New Rectangle(0, 0, 1, 1), New Point() _
                        {New Point(0, 1), _
                         New Point(1, 1), _
                         New Point(0, 0)})
            Return m
        End Get
    End Property
    Public Shared ReadOnly Property LeftRotate() As System.Drawing.Drawing2D.Matrix
        Get
            Static m As New System.Drawing.Drawing2D.Matrix()
            ' The IsIdentity test rotates the shared Static matrix only on first use, so repeated
            ' calls do not keep adding 270 degrees. The rotation is about the origin.
            If m.IsIdentity Then m.Rotate(270)
            Return m
        End Get
    End Property
    Public Shared ReadOnly Property RightRotate() As System.Drawing.Drawing2D.Matrix
        Get
            Static m As New System.Drawing.Drawing2D.Matrix()
            ' Uses the same one-time guard as LeftRotate, with 90 degrees.
            If m.IsIdentity Then m.Rotate(90)
            Return m
        End Get
    End Property
    ''' <summary>
    ''' Unlike the flips and rotations, this builds a fresh matrix on every call, scaling X and Y by
    ''' the given factors about the origin.
    ''' </summary>
    Public Shared ReadOnly Property ScaleBy(ByVal scale As PointF) As System.Drawing.Drawing2D.Matrix
        Get
            Dim m As New System.Drawing.Drawing2D.Matrix()
            m.Scale(scale.X, scale.Y)
            Return m
        End Get
    End Property
    Private ReadOnly _transformationMatrix As System.Drawing.Drawing2D.Matrix

    Public Sub New(ByVal t As System.Drawing.Drawing2D.Matrix)
        _transformationMatrix = t
    End Sub
    ''' <summary>
    ''' Refuses a selection without a position, and refuses any selection when the stored matrix is
    ''' the identity. The check reads the field, not the overridable Matrix property that apply
    ''' passes on.
    ''' </summary>
    Default Protected Overrides ReadOnly Property applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
        Get
            Return sel.HasPosition AndAlso Not _transformationMatrix.IsIdentity
        End Get
    End Property
    Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
        If Not applies(sel) Then Return
        ' Passing True transforms both corners of each node, so nodes are resized as well as
        ' moved; for example, a rotation swaps width and height.
        transform(sel, Matrix, True)
    End Sub

    Protected Overridable ReadOnly Property Matrix() As System.Drawing.Drawing2D.Matrix
        Get
            Return _transformationMatrix
        End Get
    End Property

    ''' <summary>
    ''' Works in two passes over sel. The first pass gathers the points to move (two corners or the
    ''' center per node, every support point per arc) into one list. The second pass writes the
    ''' transformed points back in the same order, so both passes must enumerate sel identically and
    ''' consume exactly what was added. Elements that are neither nodes nor arcs add and consume
    ''' nothing.
    ''' </summary>
    Protected Shared Sub transform(ByVal sel As PNML.IPNMLSelectionRO, _
            ByVal t As System.Drawing.Drawing2D.Matrix, _
            ByVal useCorners As Boolean)
        Dim cs As New PNML.Collections.Points
        Dim netEl As PNML.PNMLNetElement
        Dim node As PNML.PNMLNode
        Dim arc As PNML.PNMLArc
        For Each netEl In sel
            node = TryCast(netEl, PNML.PNMLNode)

            If Not node Is Nothing Then
                If useCorners Then
                    cs.Add(New Point(node.Left, node.Top))
                    cs.Add(New Point(node.Right, node.Bottom))
                Else
                    cs.Add(node.Center)
                End If
            Else
                arc = TryCast(netEl, PNML.PNMLArc)
                If Not arc Is Nothing Then
                    cs.AddRange(arc.SupportPoints)
                End If
            End If
        Next netEl
        ' The Points collection is read with 1-based indexes and copied into a 0-based array. The
        ' array's VB upper bound gives Count+1 elements; the extra last element stays at (0,0) and
        ' is never written back.
        Dim ar(cs.Count) As Point
        For i As Integer = 0 To cs.Count - 1
            ar(i) = cs(i + 1)
        Next i
        ' TransformPoints overwrites the array in place.
        t.TransformPoints(ar)
        Dim k As Integer = 0
        For Each netEl In sel
            node = TryCast(netEl, PNML.PNMLNode)

            If Not node Is Nothing Then
                If useCorners Then
                    ' A flip or rotation can change which transformed corner is upper-left, so the
                    ' box is rebuilt from the minima and maxima. With x becoming 1-x, Left=10 and
                    ' Right=30 turn into -9 and -29, giving a box from -29 to -9.
                    Dim leftUpper As New Point( _
                        Math.Min(ar(k).X, ar(k + 1).X), _
                        Math.Min(ar(k).Y, ar(k + 1).Y))
                    Dim rightLower As New Point( _
                        Math.Max(ar(k).X, ar(k + 1).X), _
                        Math.Max(ar(k).Y, ar(k + 1).Y))
                    ' The rebuilt rectangle is wrapped in RectangleByC, whose Center and doubled
                    ' Radius become the node's new center and dimension.
                    Dim r As New Drawing.RectangleByC(New Rectangle(leftUpper, New Size(rightLower.X - leftUpper.X, rightLower.Y - leftUpper.Y)))
                    node.Center = r.Center
                    node.Dimension = New Size(r.Radius.Width * 2, r.Radius.Height * 2)
                    k += 2
                Else
                    node.Center = ar(k)
                    k += 1
                End If
            Else
                arc = TryCast(netEl, PNML.PNMLArc)
                If Not arc Is Nothing Then
                    ' Support points are indexed from 1, in the same order AddRange appended them
                    ' in the first pass.
                    For i As Integer = 1 To arc.SupportPoints.Count
                        arc.SupportPoints(i) = ar(k)
                        k += 1
                    Next
                End If
            End If
        Next netEl
    End Sub
End Class
''' <summary>
''' A flat 1D stretcher: shifts the other net elements aside so that the selection gets room.
''' </summary>
Public Class PNML1DStretcher : Inherits PNMLHVAdjustment
    ''' <summary>
    ''' When set, only elements lying in the selection's band across the stretch axis are pushed
    ''' aside; otherwise every other element of the net is.
    ''' </summary>
    Private ReadOnly m_compact As Boolean
    Public Sub New(ByVal vertically As Boolean, ByVal compact As Boolean)
        MyBase.New(vertically)
        m_compact = compact
    End Sub
    Default Protected Overrides ReadOnly Property applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
        Get
            Return shiftAside(sel, False)
        End Get
    End Property
    Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
        shiftAside(sel, True)
    End Sub
    ''' <summary>
    ''' Serves both applies (reallyDoIt False, a dry run) and apply, and returns whether any group
    ''' had to move. Elements on one side of the selection's center line are shifted just far enough
    ''' that they no longer reach into the margined bounding box, and the elements on the other side
    ''' likewise.
    ''' </summary>
    Private Function shiftAside(ByVal sel As PNML.IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
        If Not sel.HasPosition Then Return False
        Dim bb As Rectangle = sel.BoundingBoxMargined
        If vertically Then
            Dim others As PNML.IPNMLSelectionRO
            If m_compact Then
                ' Compact mode keeps only elements between the box's left and right edges, that
                ' is, its vertical band.
                others = sel.Net.ContentAsSelection _
                    .LeftOf(bb.Right) _
                    .RightOf(bb.Left) _
                    .Except(sel)
            Else
                others = sel.Net.ContentAsSelection _
                    .Except(sel)
            End If
            Dim changed As Boolean = False
            Dim above As PNML.IPNMLSelection = others.Above(sel.Center.Y)
            If above.HasPosition Then
                ' The result is negative only when the upper group's bottom reaches past the box
                ' top. For example, bb.Top 100 and a bottom of 120 give -20, moving the group 20
                ' up; a bottom of 80 gives 0 and nothing moves.
                Dim moveDist As Integer = Math.Min(0, bb.Top - above.BoundingBox.Bottom)
                If moveDist <> 0 Then
                    changed = True
                    If reallyDoIt Then
                        above.Offset(New Point(0, moveDist))
                    End If
                End If
            End If
            ' Everything not picked as above counts as below and is pushed down by its overlap;
            ' for example, bb.Bottom 200 and a top of 180 give +20.
            Dim below As PNML.IPNMLSelection = others.Except(above)
            If below.HasPosition Then
                Dim moveDist As Integer = Math.Max(0, bb.Bottom - below.BoundingBox.Top)
                If moveDist <> 0 Then
                    changed = True
                    If reallyDoIt Then
                        below.Offset(New Point(0, moveDist))
                    End If
                End If
            End If
            Return changed
        Else
            Dim others As PNML.IPNMLSelectionRO
            If m_compact Then
                ' Compact mode keeps only elements between the box's top and bottom edges, that
                ' is, its horizontal band.
                others = sel.Net.ContentAsSelection _
                    .Above(bb.Bottom) _
                    .Below(bb.Top) _
                    .Except(sel)
            Else
                others = sel.Net.ContentAsSelection _
                    .Except(sel)
            End If
            Dim changed As Boolean = False
            ' Mirrors the vertical case on the X axis: the left group is pushed left by any
            ' overlap past bb.Left, and the rest is pushed right by any overlap past bb.Right.
            Dim left As PNML.IPNMLSelection = others.LeftOf(sel.Center.X)
            If left.HasPosition Then
                Dim moveDist As Integer = Math.Min(0, bb.Left - left.BoundingBox.Right)
                If moveDist <> 0 Then
                    changed = True
                    If reallyDoIt Then
                        left.Offset(New Point(moveDist, 0))
                    End If
                End If
            End If
            Dim right As PNML.IPNMLSelection = others.Except(left)
            If right.HasPosition Then
                Dim moveDist As Integer = Math.Max(0, bb.Right - right.BoundingBox.Left)
                If moveDist <> 0 Then
                    changed = True
                    If reallyDoIt Then
                        right.Offset(New Point(moveDist, 0))
                    End If
                End If
            End If
            Return changed
        End If
    End Function
End Class
''' <summary>
''' First apply PNML1DStretcher vertically if selection is wider than high; then horizontally, normal or compact.
''' </summary>
Public Class PNMLAlignmentPreservingStretcher : Inherits PNMLConditionalOrModifier
    Public Sub New()
        ' Lists a vertical stretch guarded by LayoutUtilities.WiderThanHigh ahead of a horizontal
        ' stretch, both non-compact. How the two are combined is left to
        ' PNMLConditionalOrModifier.
        MyBase.New(New IPNMLModifier() { _
            New PNMLSelConditionalModifier( _
                New PNML1DStretcher(True, False), _
                AddressOf LayoutUtilities.WiderThanHigh), _
            New PNML1DStretcher(False, False)})
    End Sub
End Class
''' <summary>
''' The compact version.
''' </summary>
Public Class PNMLCompactStretcher : Inherits PNMLConditionalOrModifier
    Public Sub New()
        ' Uses the same arrangement as PNMLAlignmentPreservingStretcher but with compact
        ' stretchers, so only elements in the selection's band move.
        MyBase.New(New IPNMLModifier() { _
            New PNMLSelConditionalModifier( _
                New PNML1DStretcher(True, True), _
                AddressOf LayoutUtilities.WiderThanHigh), _
            New PNML1DStretcher(False, True)})
    End Sub
End Class
''' <summary>
''' Distribute nicely.
''' </summary>
Public Class PNMLDistribute : Inherits PNMLHVAdjustment
    Public Sub New(ByVal vertically As Boolean)
        MyBase.New(vertically)
    End Sub
    Private Shared Function nodeStart(ByVal node As PNMLNode, ByVal vertically As Boolean) As Integer
        Return If(vertically, node.Top, node.Left)
    End Function
    Private Shared Function nodeEnd(ByVal node As PNMLNode, ByVal vertically As Boolean) As Integer
        Return If(vertically, node.Bottom, node.Right)
    End Function
    ''' <summary>
    ''' Comparers on center X or center Y feed the shared sorters, so nodes are ordered along the
    ''' distribution axis.
    ''' </summary>
    Private Shared Function cX(ByVal n1 As PNMLNode, ByVal n2 As PNMLNode) As Integer
        Return n1.cX.CompareTo(n2.cX)
    End Function
    Private Shared Function cY(ByVal n1 As PNMLNode, ByVal n2 As PNMLNode) As Integer
        Return n1.cY.CompareTo(n2.cY)
    End Function
    Private Shared _nodesByCx As New PNMLNodeSorter(AddressOf cX)
    Private Shared _nodesByCy As New PNMLNodeSorter(AddressOf cY)
    Default Protected Overrides ReadOnly Property applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
        Get
            Return _distribute(sel, False)
        End Get
    End Property
    Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
        _distribute(sel, True)
    End Sub

    ''' <summary>
    ''' Distribute the nodes of <c>sel</c> nicely.
    ''' </summary>
    ''' <param name="sel">The (original) selection.</param>
    ''' <param name="reallyDoIt"><c>False</c> if the result should not
    ''' be forced.</param>
    ''' <returns>True if something would change, False if not.</returns>
    ''' <requires>sel &lt;> Nothing</requires>
    ''' <ensures>if reallyDoIt=true  then result=sel.WasModified
    '''          if reallyDoIt=false then true if the visual dist
    '''                            appearance would change, false
    '''                            otherwise</ensures>
    Private Function _distribute(ByVal sel As PNML.IPNMLSelectionRO, _
            ByVal reallyDoIt As Boolean) As Boolean
        Dim changed As Boolean = False
        Dim ns As IPNMLNodesCountableRO
        If vertically Then
            ns = _nodesByCy.Sorted(sel.Nodes)
        Else
            ns = _nodesByCx.Sorted(sel.Nodes)
        End If
        ' Three nodes are needed for two gaps. Nodes sharing a center form one group, and fewer
        ' than three groups also return False further down.
        If ns.Count < 3 Then Return False
        ' Sentinels: prevEnd stays Integer.MinValue until the second group begins, which is how
        ' the first boundary is told apart. Despite the names, thisEnd holds a group's smallest
        ' start and thisMaxEnd its largest end.
        Dim prevEnd As Integer = Integer.MinValue
        Dim prevCenter As Integer = Integer.MinValue
        Dim thisEnd As Integer = Integer.MaxValue
        Dim thisMaxEnd As Integer = Integer.MinValue
        Dim gaps As New System.Collections.ArrayList()
        For Each n As PNMLNode In ns
            Dim thisCenter As Integer = nodeCenter(n, vertically)
            If thisCenter = prevCenter Then
                'same group
                thisEnd = Math.Min(nodeStart(n, vertically), thisEnd)
                thisMaxEnd = Math.Max(nodeEnd(n, vertically), thisMaxEnd)
            Else
                ' The first gap is stored only when the third group begins, because prevEnd is
                ' still Integer.MinValue when the second begins. The last gap is added after the
                ' loop, giving one gap fewer than there are groups.
                If prevEnd <> Integer.MinValue Then
                    'new group; store gap, set prevEnd, prevCenter
                    gaps.Add(thisEnd - prevEnd)
                End If
                prevEnd = thisMaxEnd
                prevCenter = thisCenter
                thisEnd = nodeStart(n, vertically)
                thisMaxEnd = nodeEnd(n, vertically)
            End If
        Next
        If gaps.Count < 1 Then Return False
        ' Each gap runs from a group's lowest start back to the previous group's highest end, so a
        ' gap is negative when groups overlap. After this line there is one gap per pair of
        ' neighbouring groups.
        gaps.Add(thisEnd - prevEnd)
        Dim gapSum As Double = 0
        Dim gap As Integer
        For Each gap In gaps
            gapSum += gap
        Next gap
        ' gapSum now holds the mean gap.
        gapSum /= gaps.Count
        ' In the loop below, curPos is the sum of the original gaps up to the current group, and
        ' shouldBeHere is the sum the mean gap would give; each node is offset by the difference.
        ' With gaps 10 and 30 the mean is 20, so the middle group (curPos 10) moves 10 further and
        ' both gaps become 20. The first group and the last group never move, so the outer extent
        ' stays put.
        Dim gapsQuasiIndex As Integer = -1
        prevCenter = Integer.MinValue
        Dim curPos As Integer

        For Each n As PNMLNode In ns
            Dim thisCenter As Integer = nodeCenter(n, vertically)
            If thisCenter <> prevCenter Then
                gapsQuasiIndex += 1
                prevCenter = thisCenter
                If gapsQuasiIndex = 0 Then
                    curPos = 0
                Else
                    curPos += DirectCast(gaps(gapsQuasiIndex - 1), Integer)
                End If
            End If
            If gapsQuasiIndex <> 0 Then
                ' This is reached at the first node of the last group. Because nodes are sorted,
                ' every remaining node belongs to that group and stays in place.
                If gapsQuasiIndex = gaps.Count Then Exit For
                ' Convert.ToInt32 rounds halves to the even integer.
                Dim shouldBeHere As Integer = Convert.ToInt32(gapSum * gapsQuasiIndex)
                If shouldBeHere <> curPos Then
                    ' A dry run stops at the first node that would move.
                    If Not reallyDoIt Then Return True
                    If vertically Then
                        n.Offset(0, shouldBeHere - curPos)
                    Else
                        n.Offset(shouldBeHere - curPos, 0)
                    End If
                    changed = True
                End If
            End If
        Next
        Return changed
    End Function
End Class
''' <summary>
''' A PNMLModifier base class for modifiers adjusting nodes (in fact, they are applicable to any selection to the
''' extent that they modify the selectees)
''' horizontally or vertially (e.g. to adjust the alignment).
''' </summary>
Public MustInherit Class PNMLHVAdjustment : Inherits PNMLModifier
    ''' <summary>
    ''' Chooses the axis; subclasses read it through the vertically property.
    ''' </summary>
    Private ReadOnly _vertically As Boolean
    Protected ReadOnly Property vertically() As Boolean
        Get
            Return _vertically
        End Get
    End Property
    ''' <summary>
    ''' The coordinate which one would want to have the same/simlar
    ''' values.
    ''' </summary>
    Protected Shared Function nodeCenter(ByVal node As PNMLNode, ByVal vertically As Boolean) As Integer
        ' Returns Y when vertically and X otherwise. PNMLAlign passes Not vertically to compare
        ' the cross axis, and PNMLDistribute passes vertically to order along the axis.
        Return If(vertically, node.cY, node.cX)
    End Function

    ''' <summary>
    ''' Get a new modifier that will adjust HV-wise, aspect vertically or horizontally.
    ''' </summary>
    ''' <param name="vertically">Adjust vertically or horizontally?</param>
    Protected Sub New(ByVal vertically As Boolean)
        _vertically = vertically
    End Sub
End Class
End Namespace
