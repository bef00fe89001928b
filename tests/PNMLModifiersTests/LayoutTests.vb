Imports System.Drawing.Drawing2D

''' <summary>The layout modifiers, each on a small net.</summary>
Public Class LayoutTests
  <Fact>
  Public Sub AlignPutsTheNodesOnTheirMeanLine()
    Dim net As New PNMLDocument()
    Dim nodes = {Place(net, 0, 10), Place(net, 100, 20), Trans(net, 200, 40)}
    ' The mean y of 10, 20 and 40 is 70/3, about 23.3, and every node lands at 23. A second run
    ' changes nothing, so it does not apply.
    Assert.True(Run(New PNMLAlign(False), All(net)))
    Assert.All(nodes, Sub(n) Assert.Equal(23, n.cY))
    Assert.False(Applies(New PNMLAlign(False), All(net)))
  End Sub

  <Fact>
  Public Sub DistributeEvensTheGapsAndKeepsTheEnds()
    Dim net As New PNMLDocument()
    Dim a = Place(net, 0, 0)
    Dim b = Place(net, 10, 0)
    Dim c = Place(net, 100, 0)
    ' The outer nodes at 0 and 100 stay put, and b moves from 10 to the middle at 50. Run again,
    ' nothing changes.
    Assert.True(Run(New PNMLDistribute(False), All(net)))
    Assert.Equal({0, 50, 100}, {a.cX, b.cX, c.cX})
    Assert.False(Applies(New PNMLDistribute(False), All(net)))
  End Sub

  <Fact>
  Public Sub FlipsAndRotationsTurnTheSelectionAboutItsCentre()
    Dim net As New PNMLDocument()
    Dim a = Place(net, 0, 0)
    Dim b = Place(net, 100, 0)
    Dim arc = Flow(a, Trans(net, 50, 200))
    arc.SupportPoints.Add(New Point(10, 100))
    ' The flip turns the two places about their common centre, so they swap sides: a ends at 101
    ' and b at 1.
    Run(New PNMLLinearlyTransformCentered(PNMLLinearlyTransform.HorizontalFlip), Sel(net, a, b))
    Assert.Equal({101, 1}, {a.cX, b.cX})
    Dim t = Trans(net, 0, 0)
    t.Dimension = New Size(40, 20)
    ' Rotating a quarter turn swaps the transition's 40 by 20 size to 20 by 40. The selected arc's
    ' support point turns with it, from (10,100) to (-55,55).
    Run(New PNMLLinearlyTransformCentered(PNMLLinearlyTransform.RightRotate), Sel(net, t, arc))
    Assert.Equal(New Size(20, 40), t.Dimension)
    Assert.Equal(New Point(-55, 55), arc.SupportPoints(1))
    ' An identity matrix moves nothing, so the transform does not apply.
    Assert.False(Applies(New PNMLLinearlyTransformCentered(New Matrix()), All(net)))
  End Sub

  <Fact>
  Public Sub TransformCentersMovesOnlyTheCentres()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 10, 20)
    ' Only centres are scaled: (10,20) times (2,3) gives (20,60), while the size stays at the
    ' default.
    Run(New PNMLLinearlyTransformCenters(PNMLLinearlyTransform.ScaleBy(New PointF(2, 3))), All(net))
    Assert.Equal(New Point(20, 60), p.Center)
    Assert.Equal(PNMLNode.DefaultSize, p.Dimension)
  End Sub

  <Fact>
  Public Sub SpringStepPullsJoinedNodesAndLeavesFarStrangers()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim t = Trans(net, 400, 0)
    Dim stranger = Place(net, 0, 400)
    Dim spring As New PNMLSpringStep(160, 0.5F)
    ' A node with no arcs feels no pull, so the spring step does not apply to the stranger.
    Assert.False(Applies(spring, Sel(net, stranger)))
    Flow(p, t)
    ' Once p is joined to t 400 away, p moves 60 along the line toward t.
    Assert.True(Run(spring, Sel(net, p)))
    Assert.Equal(New Point(60, 0), p.Center)
  End Sub

  <Fact>
  Public Sub SnapMovesNodesAndTheirSelectedArcPointsOntoTheGrid()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 13, 7)
    Dim t = Trans(net, 200, 0)
    Dim a = Flow(p, t)
    a.SupportPoints.Add(New Point(81, 39))
    a.SupportPoints.Add(New Point(121, 42))
    Dim grid = Function() New Drawing.Grid(Size.Empty, New Size(40, 40), New Size(40, 40))
    ' Node snapping moves p from (13,7) to (0,0) and the selected arc's first point from (81,39)
    ' to (80,40). Arc snapping then puts the second point at (120,40).
    Assert.True(Run(New PNMLSnapNodesToGrid(grid, Nothing), Sel(net, p, a)))
    Assert.Equal(Point.Empty, p.Center)
    Assert.Equal(New Point(80, 40), a.SupportPoints(1))
    Assert.True(Run(New PNMLSnapArcsToGrid(grid), Sel(net, a)))
    Assert.Equal(New Point(120, 40), a.SupportPoints(2))
    ' Without a grid, snapping does not apply.
    Assert.False(Applies(New PNMLSnapNodesToGrid(Nothing, Nothing), All(net)))
  End Sub

  <Fact>
  Public Sub UnoverlapWithinShiftsEachNodeOffTheOthers()
    Dim net As New PNMLDocument()
    Dim a = Place(net, 0, 0)
    Dim b = Place(net, 0, 10)
    ' The two places are 10 apart with 40-wide bodies. Only a is pushed aside, to (40,0), and a
    ' second run finds no overlap.
    Assert.True(Run(New PNMLUnOverlapWithin(), All(net)))
    Assert.Equal(New Point(40, 0), a.Center)
    Assert.Equal(New Point(0, 10), b.Center)
    Assert.False(Applies(New PNMLUnOverlapWithin(), All(net)))
  End Sub

  <Fact>
  Public Sub UnoverlapWithRestMovesTheWholeSelection()
    Dim net As New PNMLDocument()
    Dim rest = Place(net, 0, 0)
    Dim a = Place(net, 5, 0)
    Dim b = Place(net, 100, 0)
    ' Only a overlaps the unselected place, yet both selected places move by 35: a from 5 to 40
    ' and b from 100 to 135.
    Assert.True(Run(New PNMLUnOverlapWithRest(), Sel(net, a, b)))
    Assert.Equal({0, 40, 135}, {rest.cX, a.cX, b.cX})
  End Sub

  <Fact>
  Public Sub StretchersPushTheRestOutOfTheSelectionsMargin()
    Dim net As New PNMLDocument()
    Dim left = Place(net, -30, 0)
    Dim mid = Place(net, 0, 0)
    Dim right = Place(net, 40, 0)
    Dim farBelow = Place(net, 40, 500)
    ' Around mid, left moves from -30 to -60 and right from 40 to 60. farBelow, far outside mid's
    ' row, stays at 40, and the compact stretcher then finds nothing to do.
    Assert.True(Run(New PNML1DStretcher(False, True), Sel(net, mid)))
    Assert.Equal({-60, 60, 40}, {left.cX, right.cX, farBelow.cX})
    Assert.False(Applies(New PNMLCompactStretcher(), Sel(net, mid)))
    ' Not compact: everything left of the selection moves, however far below.
    Assert.True(Run(New PNMLAlignmentPreservingStretcher(), Sel(net, right)))
    Assert.Equal({-100, -40, 0}, {left.cX, mid.cX, farBelow.cX})
  End Sub

  <Fact>
  Public Sub UnoverlapStretcherMakesRoomAroundEachNode()
    Dim net As New PNMLDocument()
    Dim a = Place(net, 0, 0)
    Dim b = Place(net, 30, 0)
    ' b at x 30 overlaps a. The stretcher moves b down by 60 and keeps its x.
    Assert.True(Run(New PNMLUnoverlapStretcher(), Sel(net, a)))
    ' The net is wider than high, so b is pushed below a's margin.
    Assert.Equal(New Point(30, 60), b.Center)
  End Sub
End Class
