Imports System.Drawing
Imports PNML
Imports Drawing.HitTesting

Namespace PNMLModifiers
''' <summary>
''' Snaps the bounds of selected nodes to the grid, then re-snaps the end support points of arcs
''' that are also selected.
''' </summary>
Public Class PNMLSnapNodesToGrid
    Inherits PNMLGridBasedModifier
#Region "Public Constructor"
    Public Sub New(ByVal g As GridProvider, ByVal where As RectangleHitProvider)
        MyBase.New(g)
        _where = where
    End Sub
#End Region

#Region "Overrides"
    Protected Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            Return _snapNodesToGrid(sel, False)
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
        _snapNodesToGrid(sel, True)
    End Sub
#End Region

#Region "Private"

    Private ReadOnly Property where() As Drawing.HitTesting.RectangleHit
        Get
            ' Without a provider, corners, edges and interior are all snapped.
            If _where Is Nothing Then Return RectangleHit.Corners_Edges_Interior
            Return _where()
        End Get
    End Property

    ''' <summary>
    ''' Return true if reallyDoIt is false and some node in sel
    ''' would be snap-to-grid modified.
    ''' If reallyDoIt is true, actually applies snap-to-grid to
    ''' each node in sel other than comments and returns whether
    ''' the last of them was actually modified.
    ''' </summary>
    Private Function _snapNodesToGrid(ByVal sel As IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean

        Dim answer As Boolean = False

        ' An empty grid size or snap distance means there is no grid, so nothing changes and
        ' applies is False.
        If Grid.Size.IsEmpty Then Return answer
        If Grid.SnapDistance.IsEmpty Then Return answer

        For Each n As PNML.PNMLNode In sel.Nodes
            ' Comments never snap.
            If TypeOf (n) Is PNML.PNMLComment Then Continue For
            If n.IsHollow Then
                ' For hollow nodes the full Corners_Edges_Interior choice is passed as None; any
                ' other choice passes through unchanged. Non-hollow nodes always use the full set.
                Select Case where
                    Case RectangleHit.Corners_Edges_Interior
                        answer = _snapNodeToGrid(n, sel, Drawing.HitTesting.RectangleHit.None, reallyDoIt)
                    Case Else
                        answer = _snapNodeToGrid(n, sel, where, reallyDoIt)
                End Select
            Else
                answer = _snapNodeToGrid(n, sel, Drawing.HitTesting.RectangleHit.Corners_Edges_Interior, reallyDoIt)
            End If
            ' A query stops at the first node that would change.
            If answer AndAlso Not reallyDoIt Then Return True
        Next

        Return answer
    End Function

    Private Function _snapNodeToGrid(ByVal node As PNML.PNMLNode _
                                     , ByVal sel As IPNMLSelectionRO _
                                     , ByVal where As Drawing.HitTesting.RectangleHit _
                                     , ByVal reallyDoIt As Boolean _
                                    ) As Boolean

        Dim answer As Boolean = False

        'rSnapped is the snapped Bounds for node.
        'Notice that it might be differnt to the snap of the Bounds, depending on the snap distance,
        'selected borders, node type and size.
        Dim rSnapped As System.Drawing.Rectangle = Me.Grid.Snapped(node.Bounds, where)
        ' Unchanged bounds leave the node and its arcs alone.
        If rSnapped.Equals(node.Bounds) Then Return (False)

        If Not reallyDoIt Then Return (True)
        answer = True

        'cSnapped is the center of the snapped Bounds for node.
        Dim cSnapped As Point = New Drawing.RectangleByC(rSnapped).Center
        'delta is the difference between the center of the snapped Bounds and the current center.
        Dim delta As New Point(cSnapped.X - node.cX, cSnapped.Y - node.cY)
        ' delta must be computed before this assignment, because node.cX and node.cY follow the
        ' new bounds.
        node.Bounds = rSnapped

        'restore pins
        For Each a As PNML.PNMLArc In node.ConnectingArcs
            ' Only arcs that have support points and are themselves selected get their end points
            ' re-snapped.
            If a.SupportPoints.Count > 0 AndAlso sel.Contains(a) Then
                If a.sourceNode Is node Then
                    a.SourceAdjacentPoint = Me.Grid.Snapped(a.SourceAdjacentPoint)
                End If
                If a.targetNode Is node Then
                    ' A single-point arc whose source is also selected skips its target end.
                    If a.SupportPoints.Count = 1 AndAlso sel.Contains(a.sourceNode) Then
                        Continue For
                    End If
                    Dim ap As Point = a.TargetAdjacentPoint
                    ap.Offset(delta.X, delta.Y)
                    a.TargetAdjacentPoint = Me.Grid.Snapped(ap)
                End If
            End If
        Next

        Return answer
    End Function

    Private _where As RectangleHitProvider
#End Region
End Class
End Namespace
