Imports PNMLSynthesis
Imports wellformedfreechoice

''' <summary>The Desel/Esparza reductions and the loop additions.</summary>
Public Class SynthesisTests
  ''' <summary>
  ''' Names starting with p become places and all others transitions, each created once at (0, 0);
  ''' the name map is returned instead of the document.
  ''' </summary>
  Private Shared Function net(ByVal ParamArray arcs As String()) As Dictionary(Of String, PNMLNode)
    Dim doc As New PNMLDocument()
    Dim nodes As New Dictionary(Of String, PNMLNode)
    For Each arc In arcs
      Dim ends = arc.Split(">"c)
      For Each name In ends
        If Not nodes.ContainsKey(name) Then nodes(name) = If(name.StartsWith("p"), CType(Place(doc, 0, 0), PNMLNode), Trans(doc, 0, 0))
      Next
      Flow(nodes(ends(0)), nodes(ends(1)))
    Next
    Return nodes
  End Function

  Private Shared Function docOf(ByVal nodes As Dictionary(Of String, PNMLNode)) As PNMLNet
    ' Every node shares one container, so the first node's container is the document; an empty map
    ' makes First throw.
    Return nodes.Values.First().Container
  End Function

  <Fact>
  Public Sub AbstractionJoinsTheInputsOfThePlaceToTheOutputsOfTheTransition()
    ' ps has inputs u1 and u2 and the single output t, which only outputs pr; removing ps and t
    ' joins both u1 and u2 to pr.
    Dim n = net("u1>ps", "u2>ps", "ps>t", "t>pr")
    Dim s = All(docOf(n))
    Assert.True(Run(New PNMLAbstractionRule(), s))
    Assert.False(docOf(n).Nodes.Contains(n("ps")) OrElse docOf(n).Nodes.Contains(n("t")))
    Assert.Equal(2, CType(n("pr"), PNMLPlace).Preset.Count())
    Assert.Equal(5, s.Count())
    ' Here u1 is already joined to pr, so the abstraction does not apply.
    Dim joined = net("u1>ps", "ps>t", "t>pr", "u1>pr")
    Assert.False(Applies(New PNMLAbstractionRule(), All(docOf(joined))))
  End Sub

  <Fact>
  Public Sub AWellFormedFreeChoiceNetEndsAsOnePlaceAndOneTransitionJoinedBothWays()
    ' A free-choice net around p0: one branch splits at t1 into pa and pb and joins again at tj,
    ' the other loops through t2, pc and t3.
    Dim n = net("p0>t1", "t1>pa", "t1>pb", "pa>ta", "pb>tb", "ta>pa2", "tb>pb2", "pa2>tj", "pb2>tj", "tj>p0",
                "p0>t2", "t2>pc", "pc>t3", "t3>p0")
    Dim doc = docOf(n)
    ' The reduction ends with one place and one transition, each the other's only neighbour, and
    ' after that it no longer applies.
    Assert.True(Run(New WellFormedFreeChoiceReduction(), All(doc)))
    Assert.Equal(2, doc.Nodes.Count())
    Dim p = CType(doc.place.One, PNMLPlace)
    Assert.Same(p.Preset.One, p.Postset.One)
    Assert.False(Applies(New WellFormedFreeChoiceReduction(), All(doc)))
  End Sub

  <Fact>
  Public Sub PlaceWhoseRowIsTheSumOfTwoGoesAndANetNotWellFormedStopsEarly()
    ' c runs beside pa and pa2; e, a loop on ta, keeps the abstraction off pa at first; the
    ' choice at p0 ends in a join.
    Dim n = net("t1>pc", "pc>tj", "p0>t1", "t1>pa", "pa>ta", "ta>pa2", "pa2>tj", "p0>t2", "t2>pb", "pb>tj", "tj>p0", "pe>ta", "ta>pe")
    ' The expected result keeps 3 places and 3 transitions, tj and pb among them, with pc removed.
    Dim doc = docOf(n)
    Assert.True(Run(New WellFormedFreeChoiceReduction(), All(doc)))
    Assert.False(doc.Nodes.Contains(n("pc")))
    Assert.Equal(3, doc.place.Count())
    Assert.Equal(3, doc.trans.Count())
    Assert.True(doc.Nodes.Contains(n("tj")) AndAlso doc.Nodes.Contains(n("pb")))
  End Sub

  <Fact>
  Public Sub TransitionWhoseColumnEqualsAnothersGoes()
    ' t1 and t1b have the same inputs and outputs, so t1 is removed and 6 of the 7 nodes remain.
    Dim n = net("p0>t1", "t1>pa", "p0>t1b", "t1b>pa", "p0>t2", "t2>pb", "pa>tj", "pb>tj", "tj>p0")
    Dim doc = docOf(n)
    Assert.True(Run(New WellFormedFreeChoiceReduction(), All(doc)))
    Assert.False(doc.Nodes.Contains(n("t1")))
    Assert.Equal(6, doc.Nodes.Count())
  End Sub

  <Fact>
  Public Sub ANetThatIsNotFreeChoiceIsRefused()
    ' p1 feeds t1 and t2 while p2 feeds only t2, so the two places share an output without sharing
    ' all of them, which breaks free choice.
    Dim n = net("p1>t1", "p1>t2", "p2>t2", "t1>p2", "t2>p1")
    Assert.False(Applies(New WellFormedFreeChoiceReduction(), All(docOf(n))))
  End Sub

  <Fact>
  Public Sub LoopAdditionsAddANodeJoinedByOneBiflowArc()
    Dim doc As New PNMLDocument()
    Dim p = Place(doc, 0, 0)
    Dim t = Trans(doc, 200, 0)
    Dim s = Sel(doc, p)
    ' A selected place gets a new transition joined by one biflow arc and centred at (80, 0); the
    ' selection keeps p and grows to 3 elements.
    Assert.True(Run(New PNMLLoopAddition(), s))
    Dim added = CType(s.Transitions.One, PNMLTransition)
    Assert.Equal("biflow", added.ConnectingArcs.One.FullType)
    Assert.Equal(1, added.ConnectingArcs.Count())
    Assert.Same(p, added.ConnectingArcs.One.placeNode)
    Assert.Equal(New Point(80, 0), added.Center)
    Assert.True(s.Contains(p) AndAlso s.Count() = 3)
    Dim onT = Sel(doc, t)
    ' On a transition, the place loop adds a place holding one token, with t as both its only
    ' input and its only output.
    Assert.True(Run(New PNMLPlaceLoopAddition(), onT))
    Dim marked = CType(onT.Places.One, PNMLPlace)
    Assert.Equal(1, marked.Marking.Count())
    Assert.Same(t, marked.Preset.One)
    Assert.Same(t, marked.Postset.One)
    ' Loop addition does not apply to two places or to a transition, and place loop addition does
    ' not apply to a place.
    Assert.False(Applies(New PNMLLoopAddition(), Sel(doc, p, marked)))
    Assert.False(Applies(New PNMLLoopAddition(), Sel(doc, t)))
    Assert.False(Applies(New PNMLPlaceLoopAddition(), Sel(doc, p)))
  End Sub
End Class
