''' <summary>Pages and XOR: into and out of subnets.</summary>
Public Class PageTests
  ''' <summary>p -> t -> q with t selected.</summary>
  Private Shared Function chain(ByVal net As PNMLNet, ByRef p As PNMLPlace, ByRef t As PNMLTransition, ByRef q As PNMLPlace) As IPNMLSelection
    ' p carries one token so the tests can check that markings survive the page conversions.
    p = Place(net, 0, 0, tokens:=1)
    t = Trans(net, 100, 0)
    q = Place(net, 200, 0)
    Flow(p, t)
    Flow(t, q)
    ' Only t is selected; the page modifiers act on that transition and replace it in this
    ' selection.
    Return Sel(net, t)
  End Function

  <Fact>
  Public Sub ChangeToSubnetMovesTheTransitionIntoAPageJoinedToItsPlaces()
    Dim net As New PNMLDocument()
    Dim p As PNMLPlace = Nothing, t As PNMLTransition = Nothing, q As PNMLPlace = Nothing
    Dim s = chain(net, p, t, q)
    ' Afterwards the selection holds just the new page, centred where t was at (100, 0), and t has
    ' left the outer net.
    Assert.True(Run(New PNMLChangeToSubnet(), s))
    Dim page = CType(s.Nodes.One, PNMLPage)
    Assert.Equal(New PNMLNetElement() {page}, CType(s, PNMLSelection).ToArray())
    Assert.Equal(New Point(100, 0), page.Center)
    Assert.False(net.Nodes.Contains(t))
    ' The page's single transition reaches p and q through reference places, while outside, p and
    ' q meet the page through virtual arcs typed inflow and outflow.
    Dim inner = CType(page.net.trans.One, PNMLTransition)
    Assert.Same(p, CType(inner.Preset.One, PNMLReferencePlace).Ref)
    Assert.Same(q, CType(inner.Postset.One, PNMLReferencePlace).Ref)
    Assert.Equal({"inflow", "outflow"}, {p.ConnectingVirtualArcs.One.FullType, q.ConnectingVirtualArcs.One.FullType})
    ' p keeps its token, and a selected place alone cannot be turned into a subnet.
    Assert.Equal(1, p.Marking.Count())
    Assert.False(Applies(New PNMLChangeToSubnet(), Sel(net, p)))
  End Sub

  <Fact>
  Public Sub ChangeToTransitionReplacesThePageByOneTransition()
    Dim net As New PNMLDocument()
    Dim p As PNMLPlace = Nothing, t As PNMLTransition = Nothing, q As PNMLPlace = Nothing
    Dim s = chain(net, p, t, q)
    ' The processing time is set before the conversion so the round trip can show it reaches the
    ' new transition.
    t.ProcessingTimeMean = 3
    Run(New PNMLChangeToSubnet(), s)
    Dim page = s.Nodes.One
    ' With False the page becomes a single transition whose preset and postset are again p and q
    ' themselves, not references.
    Assert.True(Run(New PNMLChangeToTransition(False), s))
    Dim back = CType(s.Nodes.One, PNMLTransition)
    Assert.False(net.Nodes.Contains(page))
    Assert.Equal(New PNMLRefOrPlace() {p}, back.Preset.ToArray())
    Assert.Equal(New PNMLRefOrPlace() {q}, back.Postset.ToArray())
    Assert.Equal(3.0, back.ProcessingTimeMean)
    ' With a transition selected instead of a page, the modifier no longer applies.
    Assert.False(Applies(New PNMLChangeToTransition(False), s))
  End Sub

  <Fact>
  Public Sub FlattenPutsThePageContentInItsPlace()
    Dim net As New PNMLDocument()
    Dim p As PNMLPlace = Nothing, t As PNMLTransition = Nothing, q As PNMLPlace = Nothing
    Dim s = chain(net, p, t, q)
    Run(New PNMLChangeToSubnet(), s)
    ' With True the page's content goes into the outer net: p, the transition and q make 3 nodes,
    ' and no page remains.
    Assert.True(Run(New PNMLChangeToTransition(True), s))
    Assert.Equal(3, net.Nodes.Count())
    Dim flat = CType(s.Nodes.One, PNMLTransition)
    Assert.Equal(New PNMLRefOrPlace() {p}, flat.Preset.ToArray())
    Assert.Equal(New PNMLRefOrPlace() {q}, flat.Postset.ToArray())
    Assert.Equal(1, p.Marking.Count())
    Assert.Equal(0, Count(Of PNMLPage)(net))
  End Sub

  <Fact>
  Public Sub ChangeToPlaceXorReplacesTheTransitionByAPlaceXorPage()
    Dim net As New PNMLDocument()
    Dim p As PNMLPlace = Nothing, t As PNMLTransition = Nothing, q As PNMLPlace = Nothing
    Dim s = chain(net, p, t, q)
    ' t is replaced by a page flagged IsPlaceXor holding one place, and p lists that page as its
    ' adjacent subnet.
    Assert.True(Run(New PNMLChangeToPlaceXor(), s))
    Dim page = CType(s.Nodes.One, PNMLPage)
    Assert.True(page.IsPlaceXor)
    Assert.False(net.Nodes.Contains(t))
    Assert.Equal(1, page.net.place.Count())
    Assert.Same(page, p.AdjacentSubnets.One)
    Assert.False(Applies(New PNMLChangeToPlaceXor(), Sel(net, p)))
  End Sub

  <Fact>
  Public Sub ConnectHereToAPlaceXorPageReplacesItsPlaceholderTransition()
    Dim net As New PNMLDocument()
    Dim p As PNMLPlace = Nothing, t As PNMLTransition = Nothing, q As PNMLPlace = Nothing
    Dim s = chain(net, p, t, q)
    Run(New PNMLChangeToPlaceXor(), s)
    Dim page = CType(s.Nodes.One, PNMLPage)
    ' choice is the page's single place; connecting another outer place to the page adds a second
    ' transition into it, so its preset grows from 1 to 2.
    Dim choice = page.net.place.One
    Dim other = Place(net, 0, 100)
    ' The page is passed as the primary element, and the selected place is the one joined to it.
    Run(New PNMLConnectHere(Primary(page)), Sel(net, other))
    Assert.Same(page, other.AdjacentSubnets.One)
    Assert.Equal(2, choice.Preset.Count())
  End Sub

  <Fact>
  Public Sub UnfoldXorTurnsAnXorTransitionIntoAChoicePlaceInAPage()
    Dim net As New PNMLDocument()
    Dim t = Trans(net, 100, 50)
    t.IsXor = True
    Flow(Place(net, 0, 0), t)
    Flow(Place(net, 0, 100), t)
    Flow(t, Place(net, 200, 50))
    Dim s = Sel(net, t)
    ' The XOR transition with two inputs and one output becomes a page whose choice place has a
    ' preset of 2 and a postset of 1, and no transition inside stays XOR.
    Assert.True(Run(New PNMLXor2And(), s))
    Dim page = CType(s.Nodes.One, PNMLPage)
    Assert.False(s.Contains(t))
    Dim choice = page.net.place.One
    Assert.Equal(1, page.net.place.Count())
    Assert.Equal(2, choice.Preset.Count())
    Assert.Equal(1, choice.Postset.Count())
    Assert.All(page.net.AllTransitions(), Sub(x) Assert.False(x.IsXor))
    ' The selection now holds the page, not an XOR transition, so the modifier no longer applies.
    Assert.False(Applies(New PNMLXor2And(), s))
  End Sub

  <Fact>
  Public Sub Place2XorBuildsADocumentWithAnXorForEachBranchingPlace()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 100, 0)
    Flow(Trans(net, 0, 0), p)
    Flow(Trans(net, 0, 100), p)
    Dim t3 = Trans(net, 200, 0)
    Flow(p, t3)
    ' An observable selection lets the element passed to Adding be captured, although the
    ' selection itself ends empty.
    Dim s As New PNMLObservableSelection(net)
    Dim shown As PNMLNetElement = Nothing
    AddHandler s.Adding, Sub(e) shown = e
    Assert.True(Run(New PNMLPlace2Xor(), s))
    Assert.True(s.IsEmpty())
    ' The captured XOR transition has a preset of 2 and a postset of 1, like p, and sits in a
    ' container other than net that holds 3 places; its output place leads on to one transition.
    Dim xorT = CType(shown, PNMLTransition)
    Assert.True(xorT.IsXor)
    Assert.NotSame(net, xorT.Container)
    Assert.Equal(2, xorT.Preset.Count())
    Assert.Equal(1, xorT.Postset.Count())
    Dim out = CType(xorT.Postset.One, PNMLPlace)
    Assert.Equal(1, out.Postset.Count())
    Assert.Equal(3, Count(Of PNMLPlace)(xorT.Container))
    ' The original net still has its 4 nodes: p and its three transitions.
    Assert.Equal(4, net.Nodes.Count())
  End Sub
End Class
