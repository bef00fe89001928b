Imports PNML.Collections

''' <summary>The rules of the object model that the modifiers rest on.</summary>
Public Class CoreTests
  <Fact>
  Public Sub SelectionIsASetWhoseDerivedSelectionsAreCopies()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim t = Trans(net, 100, 50)
    ' Adding p again, adding Nothing and removing t, which is not in s, all leave s with its one
    ' element.
    Dim s = Sel(net, p)
    s.Add(p)
    s.Add(Nothing)
    s.Remove(t)
    Assert.Equal(1, s.Count())
    ' The clone is independent, so adding t to c leaves s without t.
    Dim c = s.Clone()
    c.Add(t)
    Assert.False(s.Contains(t))
    Dim both = Sel(net, p, t)
    Assert.Equal(New PNMLNetElement() {t}, CType(both.Except(s), PNMLSelection).ToArray())
    ' LeftOf and RightOf compare centre x against 50; Below compares centre y against 25. p at
    ' (0,0) is left of 50, while t at (100,50) is below 25 and right of 50.
    Assert.Equal(New PNMLNetElement() {p}, CType(both.LeftOf(50), PNMLSelection).ToArray())
    Assert.Equal(New PNMLNetElement() {t}, CType(both.Below(25).RightOf(50), PNMLSelection).ToArray())
    Assert.Equal(New PNMLNetElement() {t}, CType(both.OnlyRW(Function(e) TypeOf e Is PNMLTransition), PNMLSelection).ToArray())
    ' With 40 by 40 nodes, p spans (-20,-20)-(20,20) and t spans (80,30)-(120,70). The box is
    ' therefore (-20,-20) with width 140 and height 90.
    Assert.Equal(New Rectangle(-20, -20, 140, 90), both.BoundingBox)
    ' The old box centre is (50,25), so moving it to (150,15) shifts every node by (100,-10). p
    ' goes from (0,0) to (100,-10).
    both.Center = New Point(150, 15)
    Assert.Equal(New Point(100, -10), p.Center)
  End Sub

  <Fact>
  Public Sub ObservableSelectionTellsOnlyOfRealChanges()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim o As New PNMLObservableSelection(net)
    Dim log As New List(Of String)
    AddHandler o.Changed, Sub() log.Add("changed")
    AddHandler o.Adding, Sub(e) log.Add("adding")
    AddHandler o.Removing, Sub(e) log.Add("removing")
    AddHandler o.Clearing, Sub(items) log.Add("clearing")
    o.Add(p)
    o.Add(p)
    o.Remove(Trans(net, 0, 0))
    o.Clear()
    o.Clear()
    ' The repeated add of p, the removal of a non-member and the second Clear on an empty
    ' selection raise nothing. Adding comes before Changed, and Clearing comes before Changed.
    Assert.Equal(New String() {"adding", "changed", "removing", "clearing", "changed"}, log.ToArray())
  End Sub

  <Fact>
  Public Sub CopyFromMapsOriginalsToCopiesAndSkipsArcsWithAnEndLeftBehind()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0, tokens:=2)
    Dim t = Trans(net, 100, 0)
    Dim q = Place(net, 200, 0)
    Dim a = Flow(p, t)
    Dim b = Flow(t, q)
    Dim target As New PNMLDocument()
    ' q is not copied, so b has an end left behind and is skipped. The target gets the copies of
    ' p, t and a, and p's 2 tokens come with it.
    Dim map = target.CopyFrom(Sel(net, p, t, a, b))
    Dim pc = CType(map.Of(p), PNMLPlace)
    Assert.Same(target, pc.Container)
    Assert.Equal(2, pc.Marking.Count())
    Dim ac = CType(map.Of(a), PNMLTransPlaceArc)
    Assert.Same(pc, ac.placeNode)
    Assert.Same(map.Of(t), ac.transNode)
    Assert.Null(map.Of(b))
    Assert.Equal(3, target.ContentAsSelection.Count())
  End Sub

  <Fact>
  Public Sub CopyFromCopiesAPageWithItsContent()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim page As New PNMLPage(New Point(100, 0), PNMLNode.DefaultSize, net)
    ' Connecting p to the page yields a virtual arc whose Pin is a reference place inside
    ' page.net. The flow below joins that pin to an inner transition.
    Dim pin = Connecting.Connect(p, page, "inflow").ArcsVirtual.One.Pin
    Flow(pin, Trans(page.net, 0, 0))
    ' The whole content is copied into the same net. The page copy's pin refers to the copy of p,
    ' and its arc is the copy of p's virtual arc, with type "inflow" kept.
    Dim map = net.CopyFrom(net.ContentAsSelection)
    Dim pageCopy = CType(map.Of(page), PNMLPage)
    Dim pinCopy = CType(pageCopy.net.refPlace.One, PNMLReferencePlace)
    Assert.Same(map.Of(p), pinCopy.Ref)
    Assert.Equal(1, pinCopy.ConnectingArcs.Count())
    Assert.Same(pinCopy.Arc, map.Of(p.ConnectingVirtualArcs.One))
    Assert.Equal("inflow", pinCopy.ArcType)
  End Sub

  <Fact>
  Public Sub DeleteTakesArcsAndPageContentAndLeavesSelectionsAlone()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim t = Trans(net, 100, 0)
    Dim a = Flow(p, t)
    Dim page As New PNMLPage(New Point(100, 100), PNMLNode.DefaultSize, net)
    Dim v = Connecting.Connect(p, page, "outflow").ArcsVirtual.One
    Dim s = Sel(net, p)
    ' The second Delete is expected to run without error. Deletion takes away arc a, the virtual
    ' arc and the page's inner pin. It does not touch selections, so s still holds p, and p's
    ' centre is unchanged.
    p.Delete()
    p.Delete()
    Assert.True(s.Contains(p))
    Assert.Equal(New PNMLNetElement() {t, page}, CType(net.ContentAsSelection, PNMLSelection).ToArray())
    Assert.True(page.net.IsEmpty())
    Assert.Equal(New Point(0, 0), p.Center)
  End Sub

  <Fact>
  Public Sub ConnectBuildsWhatJoinsEachPairOfNodeKinds()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim q = Place(net, 200, 0)
    Dim t = Trans(net, 100, 100)
    ' A transition and a place are joined by a single arc, with t as the source of an outflow.
    Dim one = Connecting.Connect(t, p, "outflow")
    Assert.Equal(1, one.Count())
    Assert.Same(t, one.Arcs.One.sourceNode)
    ' Between two places a new transition takes the tokens from a to b.
    Dim two = Connecting.Connect(p, q, "outflow")
    Dim mid = CType(two.Transitions.One, PNMLTransition)
    Assert.Equal(New PNMLRefOrPlace() {p}, mid.Preset.ToArray())
    Assert.Equal(New PNMLRefOrPlace() {q}, mid.Postset.ToArray())
    Assert.Equal(New Point(100, 0), mid.Center)
    ' A store type like "R" needs a store place, and an unknown type is refused. After p becomes a
    ' store, "R" to t is allowed but the channel type "inflow" is not.
    Assert.False(Connecting.CanConnect(p, q, "R"))
    Assert.False(Connecting.CanConnect(p, t, "nonsense"))
    p.IsStore = True
    Assert.True(Connecting.CanConnect(p, t, "R"))
    Assert.False(Connecting.CanConnect(p, t, "inflow"))
  End Sub

  <Fact>
  Public Sub TokenCountsGiveTheDirectionOfAChannelArc()
    Dim net As New PNMLDocument()
    Dim a = Flow(Trans(net, 0, 0), Place(net, 100, 0))
    ' An outflow from t to p consumes 0 tokens and produces 1.
    Assert.Equal(New Integer() {0, 1}, {a.NrTokensConsumed, a.NrTokensProduced})
    ' Consuming 2 while producing 1 makes it a biflow. Setting production to 0 then turns it into
    ' an inflow, and the place becomes the source.
    a.SetNrTokensConsumed(2)
    Assert.Equal("biflow", a.FullType)
    a.SetNrTokensProduced(0)
    Assert.Equal("inflow", a.FullType)
    Assert.Same(a.placeNode, a.sourceNode)
    ' Choosing a type sets the counts that go with it: "inhibitor" consumes 0, and "outflow"
    ' produces 1.
    a.SetFullType("inhibitor")
    Assert.Equal(0, a.NrTokensConsumed)
    a.SetFullType("outflow")
    Assert.Equal(1, a.NrTokensProduced)
    ' A plain place's arc can become "reset" but not take store aspects like "RU".
    Assert.True(a.CanSetFullType("reset"))
    Assert.False(a.CanSetFullType("RU"))
  End Sub

  <Fact>
  Public Sub ArcTypeHelpersCombineAndChangeAspects()
    ' Aspect letters come out in a fixed order, as "CU" plus R gives "CRU" and "DR" plus C gives
    ' "CRD". Removing U from "U" leaves "U" as it was.
    Assert.Equal("CRU", PNMLTransPlaceArc.WithAspect("CU", "R"c, True))
    Assert.Equal("C", PNMLTransPlaceArc.WithAspect("CU", "U"c, False))
    Assert.Equal("U", PNMLTransPlaceArc.WithAspect("U", "U"c, False))
    Assert.NotEqual("inflow", PNMLTransPlaceArc.WithAspect("inflow", "R"c, True))
    ' Opposite channel flows combine, into "biflow" as shown below. A channel type and a store
    ' type do not combine, and neither do "inhibitor" and "reset".
    Assert.True(PNMLTransPlaceArc.CanCombineTypes("inflow", "outflow"))
    Assert.False(PNMLTransPlaceArc.CanCombineTypes("inflow", "R"))
    Assert.False(PNMLTransPlaceArc.CanCombineTypes("inhibitor", "reset"))
    Assert.Equal("biflow", PNMLTransPlaceArc.CombinedTypes("outflow", "inflow"))
    Assert.Equal("CRD", PNMLTransPlaceArc.CombinedTypes("DR", "C"))
    Assert.Equal("outflow", PNMLTransPlaceArc.OppositeFullType("inflow"))
    Assert.False(PNMLTransPlaceArc.IsDirectedChannelType("reset"))
    Assert.False(PNMLTransPlaceArc.IsStoreType("reset"))
  End Sub

  <Fact>
  Public Sub PointsAreNumberedFromOne()
    ' Numbering starts at 1: Insert(2, ...) puts (2,2) between the two points. RemoveAt(1) then
    ' drops (1,1), leaving (3,3) last.
    Dim pts As New Points()
    pts.Add(New Point(1, 1))
    pts.Add(New Point(3, 3))
    pts.Insert(2, New Point(2, 2))
    Assert.Equal(New Point(2, 2), pts(2))
    pts.RemoveAt(1)
    Assert.Equal(New Point(3, 3), pts(pts.Count))
    ' Changing the clone's first point leaves the original's first point at (2,2).
    Dim c = pts.Clone()
    c(1) = Point.Empty
    Assert.Equal(New Point(2, 2), pts(1))
  End Sub

  <Fact>
  Public Sub GridSnapsPointsAndRectanglesByTheirMark()
    ' On a 40 grid, (45,79) snaps to (40,80). For CenterTick, the centre (13,7) of the rectangle
    ' snaps to (0,0), so its corner goes to (-20,-20). For LeftTop, the corner (-7,-13) itself
    ' snaps to (0,0).
    Dim g As New Drawing.Grid(Size.Empty, New Size(40, 40), New Size(40, 40))
    Assert.Equal(New Point(40, 80), g.Snapped(New Point(45, 79)))
    Assert.Equal(New Rectangle(-20, -20, 40, 40), g.Snapped(New Rectangle(-7, -13, 40, 40), Drawing.HitTesting.RectangleHit.CenterTick))
    Assert.Equal(New Rectangle(0, 0, 40, 40), g.Snapped(New Rectangle(-7, -13, 40, 40), Drawing.HitTesting.RectangleHit.LeftTop))
    Dim near As New Drawing.Grid(Size.Empty, New Size(40, 40), New Size(5, 5))
    Assert.Equal(New Point(50, 80), near.Snapped(New Point(50, 78)))
  End Sub
End Class
