' Snaps the bounds of selected nodes to the grid, then drags the nearest support points of
' selected arcs that touch a moved node. Which part of the rectangle is snapped comes from a
' RectangleHit supplied by the provider, or In when none was given. Comment nodes are skipped;
' hollow nodes use Right in place of In, and other nodes use In in place of Right. As elsewhere,
' applies runs the same routine without changes and stops at the first node that would move.
Imports System.Drawing
Imports _Drawing = Drawing
Namespace PNMLModifiers
Public Class PNMLSnapNodesToGrid
    Inherits PNMLModifier

    Private ReadOnly _grid As _Drawing.Grid
    Private Readonly _where As RectangleHitProvider

    Private ReadOnly Property grid() As _Drawing.Grid
        Get
            Return _grid
        End Get
    End Property

    ''' <summary>
    ''' The provider is invoked on each read, so the value may differ between nodes.
    ''' </summary>
    Private ReadOnly Property where() As _Drawing.HitTesting.RectangleHit
        Get
            If _where Is Nothing Then
                Return Drawing.HitTesting.RectangleHit.In
            Else
                Return _where()
            End If
        End Get
    End Property


    Public Sub New(ByVal g As _Drawing.Grid, ByVal where As RectangleHitProvider)
        _grid = g
        _where = where
    End Sub

    Default Protected Overrides ReadOnly Property applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
        Get
            Return _snapNodesToGrid(sel, False)
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
        _snapNodesToGrid(sel, True)
    End Sub

    Private Function _snapNodesToGrid(ByVal sel As PNML.IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
        Dim b As Boolean = False

        ' An empty grid size or snap distance disables snapping.
        If grid.Size.IsEmpty Then
            Return False
        ElseIf grid.SnapDistance.IsEmpty Then
            Return False
        Else
            For Each n As PNML.PNMLNode In sel.Nodes
                If TypeOf n Is PNML.PNMLComment Then
                ElseIf n.IsHollow Then
                    Select Case where
                        Case Drawing.HitTesting.RectangleHit.In
                            b = _snapNodeToGrid(n, sel, Drawing.HitTesting.RectangleHit.Right, reallyDoIt)
                        Case Else
                            b = _snapNodeToGrid(n, sel, where, reallyDoIt)
                    End Select

                Else
                    Select Case where
                        Case Drawing.HitTesting.RectangleHit.Right
                            b = _snapNodeToGrid(n, sel, Drawing.HitTesting.RectangleHit.In, reallyDoIt)
                        Case Else
                            b = _snapNodeToGrid(n, sel, where, reallyDoIt)
                    End Select
                End If
                If b AndAlso Not reallyDoIt Then
                    Return True
                End If
            Next
            Return b
        End If
    End Function


    Private Function _snapNodeToGrid(ByVal node As PNML.PNMLNode, ByVal sel As PNML.IPNMLSelectionRO, ByVal where As Drawing.HitTesting.RectangleHit, ByVal reallyDoIt As Boolean) As Boolean
        Dim b As Boolean
        Dim newBounds As Rectangle = grid.Snapped(node.Bounds, where)

        If newBounds.Equals(node.Bounds) Then
            Return False
        ElseIf Not reallyDoIt Then
            Return True
        Else
            b = True
            Dim newCenter As Point = New Drawing.RectangleByC(newBounds).Center
            ' Taken before Bounds changes, since it needs the old center.
            Dim diffCenter As New Point(newCenter.X - node.cX, newCenter.Y - node.cY)
            node.Bounds = newBounds
            For Each a As PNML.PNMLArc In node.ConnectingArcs
                If a.SupportPoints.Count > 0 AndAlso sel.Contains(a) Then
                    ' The source-side point is snapped where it is, while the target-side point is
                    ' first moved with the node's center and then snapped.
                    If a.sourceNode Is node Then
                        a.SourceAdjacentPoint = grid.Snapped(a.SourceAdjacentPoint)
                    End If
                    ' When there is a single support point and its source node is also selected,
                    ' that point is left to the source side, so it is not shifted by this node's
                    ' move as well.
                    If a.targetNode Is node AndAlso (a.SupportPoints.Count <> 1 OrElse Not sel.Contains(a.sourceNode)) Then
                        Dim p As Point = a.TargetAdjacentPoint
                        p.Offset(diffCenter.X, diffCenter.Y)
                        a.TargetAdjacentPoint = grid.Snapped(p)
                    End If
                End If
            Next
            Return b
        End If
    End Function
End Class
End Namespace
