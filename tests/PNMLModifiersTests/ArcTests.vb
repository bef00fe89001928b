''' <summary>Modifiers and properties of arcs.</summary>
Public Class ArcTests
  <Fact>
  Public Sub ConnectHereJoinsTheSelectionToThePrimaryElement()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim t = Trans(net, 100, 0)
    Dim s = Sel(net, p)
    ' The AddedOrOriginal wrapper runs ConnectHere on the selected place p against the primary t.
    ' The next asserts show that the selection then holds only the one new arc, not p.
    Assert.True(Run(New PNMLAddedOrOriginal(New PNMLConnectHere(Primary(t))), s))
    Dim arc = CType(s.Arcs.One, PNMLTransPlaceArc)
    Assert.Equal(1, s.Count())
    ' The arc runs from place p into transition t, so it is an inflow whose target is t.
    Assert.Equal("inflow", arc.FullType)
    Assert.Same(t, arc.targetNode)
    ' Toward a place the arc is an outflow.
    Dim q = Place(net, 200, 0)
    ' Here the selected node is transition t and the primary is place q, so t gains q in its
    ' postset through an outflow arc.
    Run(New PNMLConnectHere(Primary(q)), Sel(net, t))
    Assert.Equal(New PNMLRefOrPlace() {q}, t.Postset.ToArray())
    ' ConnectHere is expected not to apply when the provider yields Nothing, and also when the
    ' primary is a store place and the selection holds a plain place.
    Assert.False(Applies(New PNMLConnectHere(Primary(Nothing)), Sel(net, p)))
    q.IsStore = True
    Assert.False(Applies(New PNMLConnectHere(Primary(q)), Sel(net, p)))
  End Sub

  <Fact>
  Public Sub InvertFlowSwapsTheTokenCounts()
    Dim net As New PNMLDocument()
    Dim a = Flow(Place(net, 0, 0), Trans(net, 100, 0))
    ' Flow made an inflow, so it consumes 1 and produces 0. After this line it consumes 2 and
    ' produces 0. Inverting swaps the counts to 0 and 2, and the type follows as "outflow".
    a.SetNrTokensConsumed(2)
    Assert.True(Run(New PNMLEachElementModifier(New PNMLInvertArcFlow()), Sel(net, a)))
    Assert.Equal({0, 2}, {a.NrTokensConsumed, a.NrTokensProduced})
    Assert.Equal("outflow", a.FullType)
    ' A biflow has no direction to invert, so the inversion no longer applies.
    a.SetFullType("biflow")
    Assert.False(New PNMLInvertArcFlow().applies(a))
  End Sub

  <Fact>
  Public Sub ChannelTypesChangeAndAreTold()
    Dim net As New PNMLDocument()
    Dim a = Flow(Place(net, 0, 0), Trans(net, 100, 0))
    ' This property holds while the selection contains an arc of type "biflow". It is asked before
    ' and after the change.
    Dim isBiflow As New PNMLContainsArcType("biflow")
    Assert.False(isBiflow.Applies(Sel(net, a)))
    Assert.True(Run(New PNMLEachElementModifier(New PNMLChangeChannelArcType("biflow")), Sel(net, a)))
    Assert.True(isBiflow.Applies(Sel(net, a)))
    ' Changing an arc to the type it already has is expected not to apply.
    Assert.False(New PNMLChangeChannelArcType("biflow").applies(a))
    ' Once the arc's place is a store, the channel type change to "reset" is expected not to apply
    ' either.
    a.placeNode.MyPlace.IsStore = True
    Assert.False(New PNMLChangeChannelArcType("reset").applies(a))
  End Sub

  <Fact>
  Public Sub StoreAspectsChangeAndAreTold()
    Dim net As New PNMLDocument()
    ' The place is built with True as its first argument, which makes it a store, so the arc below
    ' can take the store type "C".
    Dim store As New PNMLPlace(True, False, Point.Empty, PNMLNode.DefaultSize, net)
    Dim a As New PNMLTransPlaceArc("C", Trans(net, 100, 0), store)
    Dim isReader As New PNMLContainsArcAspect("reader")
    Assert.False(isReader.Applies(Sel(net, a)))
    ' Adding the reader aspect to "C" keeps the existing letter and appends R, giving "CR".
    Assert.True(Run(New PNMLEachElementModifier(New PNMLChangeStoreArcAspect("reader")), Sel(net, a)))
    Assert.Equal("CR", a.FullType)
    Assert.True(isReader.Applies(Sel(net, a)))
    ' "noncreator" removes only the C aspect, so "CR" becomes "R".
    Assert.True(Run(New PNMLEachElementModifier(New PNMLChangeStoreArcAspect("noncreator")), Sel(net, a)))
    Assert.Equal("R", a.FullType)
    ' Dropping R from "R" is expected not to apply. A store aspect is also expected not to apply
    ' to the plain channel arc that Flow builds.
    Assert.False(New PNMLChangeStoreArcAspect("nonreader").applies(a))
    Assert.False(New PNMLChangeStoreArcAspect("reader").applies(Flow(Place(net, 0, 0), Trans(net, 0, 0))))
  End Sub

  <Fact>
  Public Sub StoreAspectOfAPageArcChangesTheArcsOfItsPin()
    Dim net As New PNMLDocument()
    Dim store As New PNMLPlace(True, False, Point.Empty, PNMLNode.DefaultSize, net)
    Dim page As New PNMLPage(New Point(100, 0), PNMLNode.DefaultSize, net)
    ' Connecting a store to a page with "U" yields a virtual arc whose Pin stands in for the store
    ' inside the page's own net.
    Dim v = Connecting.Connect(store, page, "U").ArcsVirtual.One
    Dim inner As New PNMLTransPlaceArc("U", Trans(page.net, 0, 0), v.Pin)
    ' The aspect is changed only on the outer virtual arc, yet the asserts expect the inner arc at
    ' the pin to change as well: "U" becomes "UD" on both.
    Run(New PNMLEachElementModifier(New PNMLChangeStoreArcAspect("deleter")), Sel(net, v))
    Assert.Equal("UD", inner.FullType)
    Assert.Equal("UD", v.FullType)
  End Sub

  <Fact>
  Public Sub SupportPointsAreAddedAtTheSegmentAndRemovedByNumber()
    Dim net As New PNMLDocument()
    Dim a = Flow(Place(net, 0, 0), Trans(net, 100, 0))
    ' Before the add, the one existing point (50,50) is number 1.
    a.SupportPoints.Add(New Point(50, 50))
    ' The first lambda supplies the point and the second returns 0 for where it goes. The assert
    ' on the next line finds (20,20) at number 1, so (50,50) moves to number 2.
    Dim add As New PNMLOnPrimaryModifier(New PNMLAddSupportPoint(Function() New Point(20, 20), Function(arc, pt) 0), Primary(a))
    Assert.True(Run(add, Sel(net)))
    Assert.Equal(New Point(20, 20), a.SupportPoints(1))
    ' With a place as the primary element, adding a support point does not apply.
    Assert.False(Applies(New PNMLOnPrimaryModifier(New PNMLAddSupportPoint(Nothing, Nothing), Primary(a.placeNode)), Sel(net)))
    ' The lambda selects point number 2, which is (50,50). Removing it leaves (20,20) as both the
    ' first and the last point.
    Dim remove As New PNMLOnPrimaryModifier(New PNMLRemoveSupportPoint(Function(arc) 2), Primary(a))
    Assert.True(Run(remove, Sel(net)))
    Assert.Equal(New Point(20, 20), a.SupportPoints(a.SupportPoints.Count))
    ' Point number 0 does not exist, so removal does not apply.
    Assert.False(New PNMLRemoveSupportPoint(Function(arc) 0).applies(a))
  End Sub

  <Fact>
  Public Sub NormalizeDropsPointsTooCloseOrInLine()
    Dim net As New PNMLDocument()
    Dim a = Flow(Place(net, 0, 0), Trans(net, 300, 0))
    ' Two points, (0,100) and (2,100), lie 2 apart, below the tolerance of 5. The points (0,100),
    ' (50,100) and (100,100) share one line.
    For Each p In {New Point(0, 100), New Point(2, 100), New Point(50, 100), New Point(100, 100), New Point(100, 150)}
      a.SupportPoints.Add(p)
    Next
    Dim normalize As New PNMLNormalizeSupportPoints(5)
    Assert.True(normalize.applies(a))
    normalize.apply(a)
    ' Of the five points, only (100,100) and (100,150) are expected to remain. A second
    ' normalisation then finds nothing more to drop.
    Assert.Equal({New Point(100, 100), New Point(100, 150)}, Enumerable.Range(1, a.SupportPoints.Count).Select(Function(i) a.SupportPoints(i)).ToArray())
    Assert.False(normalize.applies(a))
  End Sub
End Class
