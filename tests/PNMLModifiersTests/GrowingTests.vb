''' <summary>Modifiers that grow a net, and those turning flows into biflows and back.</summary>
Public Class GrowingTests
  <Fact>
  Public Sub PlaceInterjectionSplitsATransitionInTwoThroughANewPlace()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim t = Trans(net, 100, 0)
    Dim q = Place(net, 200, 0)
    Flow(p, t)
    Flow(t, q)
    Dim s = Sel(net, t)
    ' Starting from p→t→q, t keeps its input but now outputs only to a new middle place. A second
    ' transition carries middle's tokens on to q, and middle joins the selection.
    Assert.True(Run(New PNMLPlaceInterjection(), s))
    Dim middle = CType(t.Postset.One, PNMLPlace)
    Assert.Equal(1, t.Postset.Count())
    Dim second = CType(middle.Postset.One, PNMLTransition)
    Assert.Equal(New PNMLRefOrPlace() {q}, second.Postset.ToArray())
    Assert.True(s.Contains(middle))
    ' A place and an unconnected transition together do not qualify.
    Assert.False(Applies(New PNMLPlaceInterjection(), Sel(net, p, Trans(net, 300, 300))))
  End Sub

  <Fact>
  Public Sub TransitionInterjectionSplitsAPlaceInTwoThroughANewTransition()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0, tokens:=1)
    Dim t = Trans(net, 100, 0)
    Flow(p, t)
    Dim s = Sel(net, p)
    ' p keeps its token and its input side. A new transition leads to a copy place, which takes
    ' over p's arc to t and starts with no tokens.
    Assert.True(Run(New PNMLTransitionInterjection(), s))
    Dim between = CType(p.Postset.One, PNMLTransition)
    Dim copy = CType(between.Postset.One, PNMLPlace)
    Assert.Same(t, copy.Postset.One)
    Assert.Equal(1, copy.Postset.Count())
    Assert.Equal({1, 0}, {p.Marking.Count(), copy.Marking.Count()})
    Assert.True(s.Contains(between))
    p.IsStore = True
    ' A store place cannot be split this way.
    Assert.False(Applies(New PNMLTransitionInterjection(), Sel(net, p)))
  End Sub

  <Fact>
  Public Sub IntermediatePlaceConnectorJoinsPlacesThatHaveInputAndOutput()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 100, 0)
    Flow(Trans(net, 0, 0), p)
    ' p has an input but no output yet, so the connector does not apply. Once p also feeds a
    ' transition, it gets a new transition in a loop with p, and the selection holds the new arc.
    Assert.False(Applies(New PNMLIntermediatePlaceConnector(), Sel(net, p)))
    Flow(p, Trans(net, 200, 0))
    Dim s = Sel(net, p)
    Assert.True(Run(New PNMLIntermediatePlaceConnector(), s))
    Dim loopT = CType(s.Arcs.One.transNode, PNMLTransition)
    Assert.Equal(New PNMLRefOrPlace() {p}, loopT.Preset.ToArray())
    Assert.Equal(New PNMLRefOrPlace() {p}, loopT.Postset.ToArray())
  End Sub

  <Fact>
  Public Sub TrivialWorkflowPutsATokenInTheSourceOfSourceToSink()
    Dim net As New PNMLDocument()
    Dim s = Sel(net)
    ' On an empty net, the run builds source→t→sink with one token in the source. The selection
    ' takes all 5 new elements: 3 nodes and 2 arcs.
    Assert.True(Run(New PNMLTrivialPWorkflowWithToken(), s))
    Dim t = CType(s.Transitions.One, PNMLTransition)
    Dim source = CType(t.Preset.One, PNMLPlace)
    Dim sink = CType(t.Postset.One, PNMLPlace)
    Assert.Equal({1, 0}, {source.Marking.Count(), sink.Marking.Count()})
    Assert.Equal(5, s.Count())
    ' Given a selection without a net, the run still places the workflow in a newly made document.
    Dim noNet As New PNMLSelection(CType(Nothing, PNMLNet))
    Run(New PNMLTrivialPWorkflowWithToken(), noNet)
    Assert.IsType(Of PNMLDocument)(noNet.Places.One.Container)
  End Sub

  <Fact>
  Public Sub DorbedorGeneratorStartsAnEmptyNetAndGrowsItByItsWeights()
    Dim gen As New PNMLDorbedorWorkflowGenerator()
    Dim net As New PNMLDocument()
    Dim s = Sel(net)
    ' With its starting weights, the generator does not apply even to an empty net. With every
    ' weight at 1, one run builds the 3-node trivial workflow.
    Assert.False(Applies(gen, s))
    For Each m As IPNMLModifier In gen.Members
      gen.SetWeight(m, 1)
    Next
    Assert.True(Run(gen, s))
    Assert.Equal(3, net.Nodes.Count())
    For Each m As IPNMLModifier In gen.Members
      ' With only transition interjection weighted, one run adds a transition and a place, going
      ' from 3 to 5 nodes.
      If Not TypeOf m Is PNMLTransitionInterjection Then gen.SetWeight(m, 0)
    Next
    Run(gen, All(net))
    Assert.Equal(5, net.Nodes.Count())
  End Sub

  <Fact>
  Public Sub BiflowsSplitAndOppositeFlowsCombine()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim t = Trans(net, 100, 0)
    Dim a = Flow(p, t)
    Dim b = Flow(t, p)
    ' The transition's first selected arc goes to another place.
    Dim other = Flow(t, Place(net, 0, 100))
    Dim s = Sel(net, other, a, b)
    ' a and b run in opposite directions between the same p and t, so they merge into a, now a
    ' biflow. other leads to another place and stays apart.
    Assert.True(Run(New PNMLCombineToBiflow(), s))
    Assert.Equal("biflow", a.FullType)
    other.Delete()
    s.Remove(other)
    ' After other is deleted, only a is left, because b was merged away.
    Assert.Equal(1, Count(Of PNMLArc)(net))
    ' The biflow splits again: a becomes the outflow and a new inflow arc joins the selection,
    ' which holds 2 arcs.
    Assert.True(Run(New PNMLBiflowToOppositeModifier(), s))
    Assert.Equal("outflow", a.FullType)
    Assert.Equal(2, s.Count())
    Assert.Equal("inflow", CType(s, PNMLSelection).OfType(Of PNMLTransPlaceArc)().First(Function(x) x IsNot a).FullType)
  End Sub

  <Fact>
  Public Sub BiflowControlConvertsWhatIsNotAllowed()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim t = Trans(net, 100, 0)
    Dim a = Flow(p, t)
    Dim control As New PNMLBiflowControlModifier()
    Dim s = Sel(net, a, Flow(t, p))
    ' By default opposite flows are allowed, so the control has nothing to convert.
    Assert.False(Applies(control, s))
    control.OppositeFlowsAllowed = False
    ' With opposite flows disallowed, the pair is combined into a biflow. Allowing them again
    ' while disallowing biflows splits it back into 2 arcs.
    Assert.True(Run(control, s))
    Assert.Equal("biflow", a.FullType)
    control.OppositeFlowsAllowed = True
    control.BiflowsAllowed = False
    Assert.True(Run(control, s))
    Assert.Equal(2, Count(Of PNMLArc)(net))
  End Sub
End Class
