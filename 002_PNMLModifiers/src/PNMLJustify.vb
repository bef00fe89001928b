' Layout modifiers move nodes and arc points of a selection: grid snapping, one step of a
' spring-like pull or push between nodes, and three ways of removing overlaps. Most classes route
' both applies and apply through one private function with a reallyDoIt flag. With the flag False,
' that function is a dry run that returns True at the first element it would change. With the flag
' True, it changes everything and reports whether anything moved. The grid-based classes read
' their grid through a provider delegate on every access.
Imports System.Drawing
Imports PNML

Namespace PNMLModifiers

    '''<summary>Réarrangement en grille</summary>
    Public MustInherit Class PNMLGridBasedModifier
        Inherits PNMLModifier

        '''<summary>la grille utilisée</summary>
        Private Shared Function dummyGridProvider() As Drawing.Grid
            ' Fallback grid made from three empty sizes, used when the constructor gets no
            ' provider.
            Return New Drawing.Grid(Size.Empty, Size.Empty, Size.Empty)
        End Function
        ''' <summary>
        ''' The delegate is called on every read of Grid, so a grid the provider changes later is
        ''' used by the next applies or apply without rebuilding the modifier.
        ''' </summary>
        Private _gridProvider As GridProvider = New GridProvider(AddressOf dummyGridProvider)
        Protected ReadOnly Property Grid() As Drawing.Grid
            Get
                Return _gridProvider()
            End Get
        End Property

        Protected Sub New(ByVal g As GridProvider)
            MyBase.New()
            ' A Nothing provider keeps the fallback empty grid.
            If g IsNot Nothing Then
                _gridProvider = g
            End If
        End Sub

    End Class

    '''<summary>Snapper des points de support des arcs à la grille</summary>
    Public Class PNMLSnapArcsToGrid
        Inherits PNMLGridBasedModifier

        Public Sub New(ByVal g As GridProvider)
            MyBase.New(g)
        End Sub

        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            Return _snapArcsToGrid(sel, False)
        End Function
        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            _snapArcsToGrid(sel, True)
        End Sub
        ''' <summary>
        ''' Visits every support point of every arc, virtual ones included, and compares it with its
        ''' snapped position. If only one point is off-grid, a dry run returns True as soon as it
        ''' reaches that point, while apply overwrites it in place.
        ''' </summary>
        Private Function _snapArcsToGrid(ByVal sel As IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
            Dim didIt As Boolean = False
            For Each arc As PNMLArc In sel.ArcsWithVirtual
                ' SupportPoints is indexed from 1 to Count here. An arc with no support points
                ' skips the loop.
                For i As Integer = 1 To arc.SupportPoints.Count
                    Dim original As Point = arc.SupportPoints(i)
                    Dim snapped As Point = Grid.Snapped(original)
                    If Not snapped.Equals(original) Then
                        If Not reallyDoIt Then Return True
                        didIt = True
                        arc.SupportPoints(i) = snapped
                    End If
                Next i
            Next arc
            Return didIt
        End Function

    End Class

    '''<summary>Snapper des noeuds à la grille</summary>
    Public Class PNMLSnapNodesToGrid
        Inherits PNMLGridBasedModifier

        ''' <summary>
        ''' With no provider, every node is snapped without any position constraint
        ''' (RectangleHit.All).
        ''' </summary>
        Private ReadOnly Property where() As Drawing.HitTesting.RectangleHit
            Get
                If _where Is Nothing Then
                    Return Drawing.HitTesting.RectangleHit.All
                Else
                    Return _where()
                End If
            End Get
        End Property

        '''<summary>constructeur</summary>
        '''<remarks>
        '''s'il n'y a pas de preference whereprovider, aucune contrainte
        '''de position lors du snappGrilple
        '''</remarks>
        Public Sub New(ByVal g As GridProvider, ByVal where As RectangleHitProvider)
            MyBase.New(g)
            _where = where
        End Sub
        Private _where As RectangleHitProvider

        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            Return _snapNodesToGrid(sel, False)
        End Function
        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            _snapNodesToGrid(sel, True)
        End Sub
        ''' <summary>
        ''' Comments are never snapped. Hollow nodes are snapped with the where constraint, and all
        ''' other nodes are snapped freely. If the grid size or the snap distance is empty, no node
        ''' is touched and the result is False.
        ''' </summary>
        Private Function _snapNodesToGrid(ByVal sel As IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
            Dim aZoomDidIt As Boolean = False

            'reajuster les nodes
            If Grid.Size.IsEmpty Then
                ' no grid then
            ElseIf Grid.SnapDistance.IsEmpty Then
                ' no grid then
            Else

                For Each aNode As PNMLNode In sel.Nodes
                    If TypeOf aNode Is PNMLComment Then
                        ' skip comments
                    ElseIf aNode.IsHollow Then
                        ' When no constraint is set, hollow nodes pass 0 as the hit value;
                        ' otherwise they pass the provider's value.
                        If where = Drawing.HitTesting.RectangleHit.All Then
                            aZoomDidIt = _snapNodeToGrid(aNode, sel, 0, reallyDoIt)
                        Else
                            aZoomDidIt = _snapNodeToGrid(aNode, sel, where, reallyDoIt)
                        End If
                    Else
                        aZoomDidIt = _snapNodeToGrid(aNode, sel, Drawing.HitTesting.RectangleHit.All, reallyDoIt)
                    End If
                    ' A dry run stops at the first node that would move.
                    If aZoomDidIt AndAlso Not reallyDoIt Then Return True
                Next aNode
            End If
            _snapNodesToGrid = aZoomDidIt
        End Function

        Private Overloads Function _snapNodeToGrid( _
           ByVal node As PNMLNode, _
           ByVal sel As IPNMLSelectionRO, _
           ByVal where As Drawing.HitTesting.RectangleHit, _
           ByVal reallyDoIt As Boolean _
         ) As Boolean
            ' Snaps the whole bounds rectangle, honouring where. If it is already on the grid, the
            ' node and its arcs stay as they are.
            Dim snapped As Rectangle = Grid.Snapped(node.Bounds, where)
            If snapped.Equals(node.Bounds) Then Return False
            If Not reallyDoIt Then Return True

            ' resize the node
            Dim didIt As Boolean = True
            ' The center shift is computed before Bounds is reassigned, so cX and cY still hold
            ' the old center. For example, an old center of (10,10) and a snapped center of (12,8)
            ' give a shift of (2,-2).
            Dim newCenter As Point = New Drawing.RectangleByC(snapped).Center
            Dim shiftRoundRectXYs As Point = New Point( _
             newCenter.X - node.cX, _
             newCenter.Y - node.cY _
            )
            node.Bounds = snapped

            ' shift the arcs connected on other sides
            For Each arc As PNML.PNMLArc In node.ConnectingArcs
                ' Only selected arcs that have support points are adjusted; their end segment is
                ' moved along with the node.
                If arc.SupportPoints.Count = 0 Then Continue For
                If Not sel.Contains(arc) Then Continue For
                If arc.sourceNode Is node Then
                    ' An arc with a single support point whose other end is also selected keeps
                    ' that point. The same test guards the target side below.
                    If arc.SupportPoints.Count = 1 AndAlso sel.Contains(arc.targetNode) Then
                        ' don't mess up circular arcs
                    Else
                        Dim source As Point = arc.SourceAdjacentPoint
                        source.Offset(shiftRoundRectXYs.X, shiftRoundRectXYs.Y)
                        ' The support point next to the node moves by the center shift and is then
                        ' snapped again. For example, (30,40) shifted by (2,-2) becomes (32,38)
                        ' before snapping.
                        arc.SourceAdjacentPoint = Grid.Snapped(source)
                    End If
                End If
                If arc.targetNode Is node Then
                    If arc.SupportPoints.Count = 1 AndAlso sel.Contains(arc.sourceNode) Then
                        ' don't mess up circular arcs
                    Else
                        Dim target As Point = arc.TargetAdjacentPoint
                        target.Offset(shiftRoundRectXYs.X, shiftRoundRectXYs.Y)
                        arc.TargetAdjacentPoint = Grid.Snapped(target)
                    End If
                End If
            Next arc

            Return didIt
        End Function

    End Class

    '''<summary>une étape de rapprochement des noeuds qui sont trop près l'un de l'autre 
    ''' (inspired by spring theory for Kamada-Kahwai</summary>
    Public Class PNMLSpringStep
        Inherits PNMLModifier

        Public Sub New(ByVal idealDist As Single, ByVal stepFactor As Single)
            _idealDist = idealDist
            ' Clamps the step factor to the range Single.Epsilon to 1. A value of 3 becomes 1, and
            ' 0 or a negative value becomes Single.Epsilon. idealDist is stored unchecked.
            _stepFactor = Math.Max(Single.Epsilon, Math.Min(stepFactor, 1))
        End Sub
        Private _idealDist, _stepFactor As Single

        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            Return springStep(sel, False)
        End Function
        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            springStep(sel, True)
        End Sub
        ''' <summary>
        ''' For each selected node, sums a correction from every other node in the whole net. Nodes
        ''' closer than idealDist push it away. Farther nodes pull it closer only when an arc links
        ''' the two. The correction is (current - ideal) * stepFactor along the unit vector toward
        ''' the other node. For example, with ideal 100, factor 0.5 and a neighbour at (60,0): -40 *
        ''' 0.5 * 60/60 = -20, then rr.X = -20 * 0.5 = -10, so the node moves 10 to the left.
        ''' </summary>
        Private Function springStep(ByVal sel As IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
            Dim selectedNodes As PNML.Collections.IPNMLNodeEnumerable = sel.Nodes
            Dim allNodes As PNML.Collections.IPNMLNodeEnumerable = sel.Net.Nodes
            Dim didIt As Boolean = False
            For Each aNode As PNML.PNMLNode In selectedNodes
                Dim sumX As Double = 0.0
                Dim sumY As Double = 0.0
                For Each otherNode As PNML.PNMLNode In allNodes
                    If otherNode Is aNode Then Continue For ' skip ourself
                    Dim toOther As PointF = New PointF(otherNode.cX - aNode.cX, otherNode.cY - aNode.cY)
                    Dim currentDist As Double = Math.Sqrt(toOther.X ^ 2 + toOther.Y ^ 2)
                    If currentDist = _idealDist Then Continue For ' nothing to do
                    If currentDist > _idealDist AndAlso Not aNode.AnArcExistsBetween(otherNode) Then Continue For ' don't space unconnected nodes out 
                    Dim correctionMag As Double = currentDist - _idealDist
                    ' Coincident centers: toOther is the zero vector here, so this adds nothing
                    ' and avoids dividing by zero.
                    If currentDist = 0D Then
                        sumX += toOther.X
                        sumY += toOther.Y
                    Else
                        sumX += correctionMag * _stepFactor * toOther.X / currentDist
                        sumY += correctionMag * _stepFactor * toOther.Y / currentDist
                    End If
                Next 'otherNode
                ' The step factor is applied a second time when the sum is turned into an integer
                ' offset.
                Dim rr As Point = New Point( _
                 Convert.ToInt32(Math.Min(sumX * _stepFactor, Int32.MaxValue)), _
                 Convert.ToInt32(Math.Min(sumY * _stepFactor, Int32.MaxValue)) _
                )
                ' Offsets under one unit on both axes count as no change, so rounding noise does
                ' not make applies report True.
                If Math.Abs(rr.X) < 1 AndAlso Math.Abs(rr.Y) < 1 Then Continue For
                If Not reallyDoIt Then Return True

                didIt = True
                ' Nodes move immediately, so selected nodes handled later in the same pass measure
                ' against already moved positions.
                aNode.Offset(rr.X, rr.Y)
            Next 'aNode
            springStep = didIt
        End Function
    End Class

    '''<summary>rend non-overlappés les noeuds qui se recouvrent avec max un recouvrement de 50%
    ''' utilise un algorithme de compactage itératif aggressif</summary>
    Public Class PNMLUnoverlapStretcher
        Inherits PNMLModifier

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' One modifier chain, shared by all instances, to which applies and apply simply delegate.
        ''' IsNode is the predicate handed to the selective modifier around PNMLCompactStretcher.
        ''' </summary>
        Private Shared theModifier As PNMLModifier = New PNMLEachElementAsSelModifier(New PNMLSelectiveModifier( _
         New PNMLCompactStretcher, New PNML.Collections.PNMLNetElementPredicate(AddressOf IsNode)))
        Private Shared Function IsNode(ByVal elem As PNML.PNMLNetElement) As Boolean
            Return TypeOf elem Is PNML.PNMLNode
        End Function

        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            Return theModifier.Applies(sel)
        End Function
        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            theModifier.Apply(sel)
        End Sub

    End Class

    '''<summary>rend non-overlappés les noeuds de la sélection qui se recouvrent avec max un recouvrement de 50%</summary>
    Public Class PNMLUnOverlapWithin
        Inherits PNMLModifier

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            Return shiftToAvoidOverlap(sel, False)
        End Function
        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            shiftToAvoidOverlap(sel, True)
        End Sub

        'trie par X, et par Y seulement à X identiques, pour process en ordre 
        '(=> minimal effect possible après un shift sur un overlap qui avait possiblement déjà été réparé)
        Private Shared _nodesByCxThenCy As PNML.Collections.PNMLNodeSorter = New PNML.Collections.PNMLNodeSorter( _
         New PNML.Collections.PNMLNodeComparator(AddressOf cXThencY))
        ''' <summary>
        ''' Orders by center X, and uses center Y only to break ties. For example, (5,9) comes
        ''' before (7,1), and (5,2) comes before (5,9).
        ''' </summary>
        Private Shared Function cXThencY(ByVal n1 As PNML.PNMLNode, ByVal n2 As PNML.PNMLNode) As Integer
            Dim keyval As Integer = n1.cX.CompareTo(n2.cX)
            If keyval = 0 Then keyval = n1.cY.CompareTo(n2.cY)
            Return keyval
        End Function

        ''' <summary>
        ''' Only non-hollow selected nodes take part, both as movers and as obstacles. They are
        ''' handled in cX-then-cY order and each is offset at once, so later nodes are checked
        ''' against positions that have already moved. A selection without position gives False.
        ''' </summary>
        Private Shared Function shiftToAvoidOverlap(ByVal sel As IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
            If Not sel.HasPosition Then Return False
            Dim movableNodes As New PNML.Collections.PNMLNodes
            For Each node As PNML.PNMLNode In sel.Nodes
                If Not node.IsHollow Then movableNodes.Add(node)
            Next node
            Dim doneIt As Boolean = False
            For Each aNode As PNML.PNMLNode In _nodesByCxThenCy.Sorted(movableNodes)
                ' Point.Empty is the starting shift for each node, so every node computes its own
                ' shift independently.
                Dim shift As Point = aNode.shiftFurtherDownRightRequiredToAvoidMoreThanHalfOverlapping(movableNodes, Point.Empty)
                If Not shift.IsEmpty Then
                    If reallyDoIt Then
                        aNode.Offset(shift.X, shift.Y)
                        doneIt = True
                    Else
                        Return True
                    End If
                End If
            Next aNode
            shiftToAvoidOverlap = doneIt
        End Function

    End Class

    '''<summary>rend non-overlappés les noeuds de la sélection et réf</summary>
    Public Class PNMLUnOverlapWithRest
        Inherits PNMLModifier

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            Return shiftToAvoidOverlap(sel, False)
        End Function
        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            shiftToAvoidOverlap(sel, True)
        End Sub

        ''' <summary>
        ''' Obstacles are the non-hollow net nodes outside the selection. One shift is accumulated
        ''' over all non-hollow selected nodes and then applied to every selected element, arcs
        ''' included, so the selection moves as a rigid block. A selection without a net gives
        ''' False.
        ''' </summary>
        Private Shared Function shiftToAvoidOverlap(ByVal sel As IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
            Dim net As PNML.PNMLNet = sel.Net
            If net Is Nothing Then Return False
            Dim obstacles As New PNML.Collections.PNMLNodes
            For Each aNode As PNML.PNMLNode In net.Nodes
                If Not aNode.IsHollow AndAlso Not sel.Contains(aNode) Then
                    obstacles.Add(aNode)
                End If
            Next aNode
            Dim shift As Point = New Point(0, 0)
            For Each aNode As PNML.PNMLNode In sel.Nodes
                If Not aNode.IsHollow Then
                    ' Each call starts from the shift accumulated so far, so the result is a
                    ' single offset covering all selected nodes.
                    shift = aNode.shiftFurtherDownRightRequiredToAvoidMoreThanHalfOverlapping(obstacles, shift)
                End If
            Next aNode
            If shift.IsEmpty Then Return False

            If reallyDoIt Then
                ' Every element of the selection gets the same offset, which keeps its internal
                ' layout.
                For Each element As PNML.PNMLNetElement In sel
                    element.Offset(shift.X, shift.Y)
                Next element
            End If

            Return True
        End Function
    End Class

End Namespace
