Imports System.Drawing
Imports PNML

Namespace PNMLModifiers
    ''' <summary>
    ''' Base for modifiers that need a grid. The grid is fetched through the delegate on every
    ''' access, so it follows whatever the provider yields at that moment.
    ''' </summary>
    Public MustInherit Class PNMLGridBasedModifier : Inherits PNMLModifier
        ''' <summary>
        ''' Fallback grid whose sizes are all empty; the node snapping below then returns without
        ''' moving anything.
        ''' </summary>
        Private Shared Function dummyGridProvider() As Drawing.Grid
            Return New Drawing.Grid(Size.Empty, Size.Empty, Size.Empty)
        End Function
        ''' <summary>
        ''' A pseuo grid falbe at least one which can test if it is empty.
        ''' </summary>
        ''' <remarks></remarks>
        Friend _gridProvider As GridProvider = New GridProvider(AddressOf dummyGridProvider)

        Protected ReadOnly Property Grid() As Drawing.Grid
            Get
                Return _gridProvider.Invoke()
            End Get
        End Property

        Protected Sub New(ByVal g As GridProvider)
            MyBase.new()
            ' A Nothing provider keeps the empty fallback, so reading Grid never fails for lack of
            ' a provider.
            If g Is Nothing = False Then _gridProvider = g
        End Sub
    End Class

    ''' <summary>
    ''' Snaps the selected nodes to the grid.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PNMLSnapNodesToGrid : Inherits PNMLGridBasedModifier
        Private ReadOnly _where As RectangleHitProvider

        ''' <summary>
        ''' The corns where things should snap to. Typically 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property [where]() As Drawing.HitTesting.RectangleHit
            Get
                ' Without a provider, CenterTick is the mark used.
                If _where Is Nothing Then Return Drawing.HitTesting.RectangleHit.CenterTick
                Return _where.Invoke()
            End Get
        End Property

        ''' <summary>
        ''' Constructor of grid snapping modifiers
        ''' </summary>
        ''' <param name="g">A delegate function yielding the grid to which to adjust. 
        ''' Typically, this is a pointer to a Grid held by the view to which the selection belnogs;
        ''' </param>
        ''' <param name="where">A delegate function indicating which corner of a
        ''' node should be snapped to the grid. Typically, this is a pointer to a rectangle hit held by the view to which 
        ''' the selection belongs. If nothing is provided, then Centertick is assumed. If 5 (Centertick) is provided,
        ''' then each node will be snapped by its LeftTop corner, unless it is the horizontal or 
        ''' vertical projection of an associated (in or out)arc, in which case the center point is snapped
        ''' to the grid.
        ''' </param>
        ''' <remarks></remarks>
        Public Sub New(ByVal g As GridProvider, ByVal where As RectangleHitProvider)
            MyBase.New(g)
            _where = where
        End Sub


        ''' <summary>
        ''' Tests if snapping the selected nodes to the grid would change any of them.
        ''' </summary>
        ''' <param name="sel">The context: the neighbouring net elements</param>
        ''' <remarks></remarks>
        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
            Return _snapNodesToGrid(sel, False)
        End Function

        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            _snapNodesToGrid(sel, True)
        End Sub

        ''' <summary>
        ''' Snap all nodes of a selection to theiri nearest grid point.
        ''' </summary>
        ''' <param name="sel">The current selection.</param>
        ''' <param name="reallyDoIt">Iff reallyDoIt is true then the movemet is really
        ''' applied to all selected nodes.</param>
        ''' <returns>True iff reallyDoIt is false and there is a node in sel whose bounds
        ''' do not snap to the nearest grid position.</returns>
        ''' <remarks></remarks>
        Private Function _snapNodesToGrid(ByVal sel As PNML.IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
            Dim applied As Boolean = False
            ' An empty grid size or snap distance means there is no grid to snap to, so nothing
            ' applies and nothing moves.
            If Grid.Size.IsEmpty Then Return applied
            If Grid.SnapDistance.IsEmpty Then Return applied

            For Each n As PNML.PNMLNode In sel.Nodes
                If TypeOf n Is PNML.PNMLComment Then
                    'comments are not snapped
                ElseIf n.IsHollow Then
                    'this option applies to scroll left (mark==Centertick) and to all other marks: projections (if 
                    'associated arcs are selected too) rather than corners are snapped.
                    Select Case where
                        Case Drawing.HitTesting.RectangleHit.CenterTick
                            ' For hollow nodes the CenterTick mark is replaced by LeftTop, so they
                            ' snap by their corner. Any other mark is used as given.
                            applied = _snapNodeToGrid(n, sel, Drawing.HitTesting.RectangleHit.LeftTop, reallyDoIt)
                        Case Else
                            applied = _snapNodeToGrid(n, sel, where, reallyDoIt)
                    End Select
                Else
                    ' Non-hollow nodes always snap by their center, whatever mark is chosen.
                    applied = _snapNodeToGrid(n, sel, Drawing.HitTesting.RectangleHit.CenterTick, reallyDoIt)
                End If
                ' In a dry run the first node that would move ends the scan with True.
                If applied AndAlso Not reallyDoIt Then Return True
            Next

            Return applied
        End Function

        ''' <summary>
        ''' Scrolling snap all nodes of a selection to their nerest grid point
        ''' </summary>
        ''' <param name="node">The node to snap 'where'.</param>
        ''' <param name="sel">The current selection.</param>
        ''' <param name="where">A corner of the node's bounding box. If 'Centertick' then the center point is concerned
        ''' and it is snapped 'horizontally' and/or 'vertically'.</param>
        ''' <param name="reallyDoIt">Iff reallyDoIt is true then the movemet is really
        ''' applied to all selected nodes.</param>
        ''' <returns>True iff reallyDoIt is True and node is modified or if reallyDoIt is False and a change to node's bounds would
        ''' occur if it would be applied ''where'.</returns>
        ''' <remarks></remarks>
        Private Function _snapNodeToGrid(ByVal node As PNML.PNMLNode, _
                                         ByVal sel As PNML.IPNMLSelectionRO, _
                                         ByVal [where] As Drawing.HitTesting.RectangleHit, _
                                         ByVal reallyDoIt As Boolean) As Boolean
            Dim applied As Boolean
            ' The snapped bounds are computed and compared first, so a node already on the grid
            ' returns False and its arcs are untouched.
            Dim preSnappedBounds As Rectangle = Grid.Snapped(node.Bounds, [where])
            If preSnappedBounds.Equals(node.Bounds) Then Return False
            If Not reallyDoIt Then Return True
            applied = True
            Dim snappedCenter As Point = New Drawing.RectangleByC(preSnappedBounds).Center
            ' The shift must be taken before Bounds is reassigned, since cX and cY still give the
            ' old center. For example, center (13, 7) snapped to (10, 10) gives shift (-3, 3).
            Dim shift As New Point(snappedCenter.X - node.cX, snappedCenter.Y - node.cY)
            node.Bounds = preSnappedBounds

            'adjust the directly connecting arcs in the selection
            For Each a As PNML.PNMLArc In node.ConnectingArcs
                ' Only arcs that have support points and are themselves selected get their end
                ' points moved. Other arcs keep their support points.
                If a.SupportPoints.Count() > 0 AndAlso sel.Contains(a) Then 'adjust the arc if its adjoining point is in the sel.
                    If a.sourceNode Is node Then
                        'following btw: a.sourceNode <> node implies a.targetNode=node,so that we can adjust that point assuming it's an outgoing arc)
                        If Not (a.SupportPoints.Count = 1 AndAlso sel.Contains(a.targetNode)) Then 'otherwise the source adjacent point shouldn't change.
                            ' The point next to the source moves by the node's shift and is then
                            ' snapped again, so it stays on the grid.
                            Dim adjacentPoint As Point = a.SourceAdjacentPoint
                            adjacentPoint.Offset(shift.X, shift.Y)
                            a.SourceAdjacentPoint = Grid.Snapped(adjacentPoint)
                        End If
                    End If
                    If a.targetNode Is node Then
                        If a.SupportPoints.Count = 1 AndAlso sel.Contains(a.sourceNode) Then Continue For 'the target point shouldn't change.
                        Dim adjacentPoint As Point = a.TargetAdjacentPoint
                        adjacentPoint.Offset(shift.X, shift.Y)
                        ' Likewise, the point next to the target follows the shift and is snapped
                        ' back onto the grid.
                        a.TargetAdjacentPoint = Grid.Snapped(adjacentPoint)
                    End If
                End If
            Next

            Return applied
        End Function
    End Class
End Namespace
