Imports PNMLReductions.Murata
Imports PNMLReductions.Berthelot
Imports PNMLWorkflow

''' <summary>The Murata, Berthelot and workflow reductions, each on a small net.</summary>
Public Class ReductionTests
  ''' <summary>Nodes named by a letter and a number: p for places, t for transitions; "a>b" arcs.</summary>
  Private Class NetOf
    ''' <summary>
    ''' Net holds every node created for this instance, and Nodes maps each name used in the arc
    ''' strings to its node.
    ''' </summary>
    Public ReadOnly Net As New PNMLDocument()
    Public ReadOnly Nodes As New Dictionary(Of String, PNMLNode)

    ''' <summary>
    ''' Each argument is one arc "a&gt;b", and both ends are created on first mention, so the arc
    ''' list alone defines the net.
    ''' </summary>
    Public Sub New(ByVal ParamArray arcs As String())
      For Each arc In arcs
        Dim ends = arc.Split(">"c)
        Flow(node(ends(0)), node(ends(1)))
      Next
    End Sub

    Private Function node(ByVal name As String) As PNMLNode
      If Not Nodes.ContainsKey(name) Then
        ' Nodes are spaced by creation order: the third new name gets x = 200, places sit on y = 0
        ' and transitions on y = 100.
        Dim at As Integer = 100 * Nodes.Count
        ' Any name starting with p is a place and every other name a transition, so names such as
        ' "u" or "v" give transitions.
        Nodes(name) = If(name.StartsWith("p"), CType(Place(Net, at, 0), PNMLNode), Trans(Net, at, 100))
      End If
      Return Nodes(name)
    End Function

    Default Public ReadOnly Property Item(ByVal name As String) As PNMLNode
      Get
        Return Nodes(name)
      End Get
    End Property

    Public Function Has(ByVal name As String) As Boolean
      ' A node removed by a reduction stays in Nodes, so Has looks in the document itself.
      Return Net.Nodes.Contains(Nodes(name))
    End Function

    Public Function Tokens(ByVal name As String) As Integer
      Return CType(Nodes(name), PNMLPlace).Marking.Count()
    End Function

    Public Sub Mark(ByVal name As String, ByVal n As Integer)
      ' Each pass adds one fresh token; n = 0 adds none.
      For i As Integer = 1 To n
        CType(Nodes(name), PNMLPlace).Marking.Add(New PNMLTokenContent())
      Next
    End Sub
  End Class

  <Fact>
  Public Sub FusionOfSeriesPlacesJoinsThePlacesAroundTheTransition()
    Dim n As New NetOf("t0>p1", "p1>t", "t>p2", "p2>t2")
    n.Mark("p1", 1)
    n.Mark("p2", 2)
    ' With only t and p1 selected, and not p2, the fusion does not apply.
    Assert.False(Applies(New FusionOfSeriesPlaces(), Sel(n.Net, n("t"), n("p1"))))
    Dim s = All(n.Net)
    Assert.True(Run(New FusionOfSeriesPlaces(), s))
    Assert.False(n.Has("t") OrElse n.Has("p2"))
    ' p1 absorbs p2: its tokens become 1 + 2 = 3, and it takes over p2's output t2 while keeping
    ' its input t0.
    Assert.Equal(3, n.Tokens("p1"))
    Assert.Same(n("t2"), CType(n("p1"), PNMLPlace).Postset.One)
    Assert.Same(n("t0"), CType(n("p1"), PNMLPlace).Preset.One)
    Assert.Equal(3, n.Net.Nodes.Count())
    Assert.Equal(5, s.Count())
    Assert.False(Applies(New FusionOfSeriesPlaces(), s))
  End Sub

  <Fact>
  Public Sub FusionOfSeriesTransitionsJoinsTheTransitionsAroundAnEmptyPlace()
    Dim n As New NetOf("p0>t1", "t1>p", "p>t2", "t2>p3")
    n.Mark("p", 1)
    ' A token on the middle place blocks fusing the transitions; once it is cleared, t1 absorbs t2
    ' and the net reads p0 > t1 > p3.
    Assert.False(Applies(New FusionOfSeriesTransitions(), All(n.Net)))
    CType(n("p"), PNMLPlace).Marking.Clear()
    Assert.True(Run(New FusionOfSeriesTransitions(), All(n.Net)))
    Assert.False(n.Has("p") OrElse n.Has("t2"))
    Dim t1 = CType(n("t1"), PNMLTransition)
    Assert.Equal(New PNMLRefOrPlace() {CType(n("p0"), PNMLRefOrPlace)}, t1.Preset.ToArray())
    Assert.Equal(New PNMLRefOrPlace() {CType(n("p3"), PNMLRefOrPlace)}, t1.Postset.ToArray())
  End Sub

  <Fact>
  Public Sub FusionOfParallelPlacesDropsThePlaceWithMoreTokens()
    Dim n As New NetOf("t1>p1", "p1>t2", "t1>p2", "p2>t2", "t2>p3")
    n.Mark("p1", 1)
    ' With t2 left out of the selection, the fusion does not apply.
    Assert.False(Applies(New FusionOfParallelPlaces(), Sel(n.Net, n("p1"), n("p2"), n("t1"))))
    ' p1 holds one token and p2 none, so p1 is the place dropped.
    Assert.True(Run(New FusionOfParallelPlaces(), All(n.Net)))
    Assert.False(n.Has("p1"))
    Assert.True(n.Has("p2") AndAlso n.Has("p3"))
  End Sub

  <Fact>
  Public Sub FusionOfParallelTransitionsDropsTheSecond()
    Dim n As New NetOf("p1>t1", "t1>p2", "p1>t2", "t2>p2")
    ' An inhibitor arc makes t2's input differ from t1's and blocks the fusion; setting it back to
    ' inflow makes the two transitions parallel again.
    CType(n("t2"), PNMLTransition).ConnectingArcs.One.SetFullType("inhibitor")
    Assert.False(Applies(New FusionOfParallelTransitions(), All(n.Net)))
    CType(n("t2"), PNMLTransition).ConnectingArcs.One.SetFullType("inflow")
    Assert.True(Run(New FusionOfParallelTransitions(), All(n.Net)))
    Assert.False(n.Has("t2"))
    Assert.True(n.Has("t1"))
  End Sub

  <Fact>
  Public Sub SelfLoopsGoWhileTheirNodeKeepsAnotherNeighbour()
    ' p loops with t, and t also feeds p2; the place is eliminated only after it is marked.
    Dim n As New NetOf("p>t", "t>p", "t>p2")
    Assert.False(Applies(New EliminationOfSelfLoopPlaces(), All(n.Net)))
    n.Mark("p", 1)
    Assert.True(Run(New EliminationOfSelfLoopPlaces(), All(n.Net)))
    Assert.False(n.Has("p"))
    ' In m, t loops with p while p also feeds u, so t is eliminated and u stays.
    Dim m As New NetOf("p>t", "t>p", "p>u")
    Assert.True(Run(New EliminationOfSelfLoopTransitions(), All(m.Net)))
    Assert.False(m.Has("t"))
    Assert.True(m.Has("u"))
    ' In lone, neither node of the loop has another neighbour, so neither elimination applies.
    Dim lone As New NetOf("p>t", "t>p")
    lone.Mark("p", 1)
    Assert.False(Applies(New EliminationOfSelfLoopTransitions(), All(lone.Net)))
    Assert.False(Applies(New EliminationOfSelfLoopPlaces(), All(lone.Net)))
  End Sub

  <Fact>
  Public Sub MurataRulesTakeAMarkedCycleDownToOnePlaceOneTransitionAndTheToken()
    ' A three-step cycle with one token on p1; the rules leave 2 nodes, a place keeping the token
    ' and one transition both before and after it, and the selection ends matching the net's
    ' content.
    Dim n As New NetOf("p1>t1", "t1>p2", "p2>t2", "t2>p3", "p3>t3", "t3>p1")
    n.Mark("p1", 1)
    Dim s = All(n.Net)
    Assert.True(Run(New MurataRules(), s))
    Dim place = CType(n.Net.place.One, PNMLPlace)
    Assert.Equal(2, n.Net.Nodes.Count())
    Assert.Equal(1, place.Marking.Count())
    Assert.Same(place.Preset.One, place.Postset.One)
    Assert.Equal(n.Net.ContentAsSelection.Count(), s.Count())
  End Sub

  <Fact>
  Public Sub BerthelotRulesRemoveIdentityAndIdenticalTransitions()
    ' t1 and t2 both run from p1 to p2, t3 loops on p2, and t4 only feeds p1.
    Dim n As New NetOf("p1>t1", "t1>p2", "p1>t2", "t2>p2", "p2>t3", "t3>p2", "t4>p1")
    ' t4 has no input place, so it is neither an identity transition nor identical to t1 or t3.
    Assert.False(Applies(New IdentityTransition(), Sel(n.Net, n("t4"))))
    Assert.False(Applies(New IdenticalTransition(), Sel(n.Net, n("t1"), n("t3"), n("t4"))))
    Assert.True(Run(New BerthelotRules(), All(n.Net)))
    Assert.False(n.Has("t2") OrElse n.Has("t3"))
    Assert.True(n.Has("t1") AndAlso n.Has("t4"))
  End Sub

  <Fact>
  Public Sub WorkflowReductionTakesASoundNetToSourceTransitionSinkStepByStep()
    ' An AND split at ts and a join at tj between the source pi and the sink po.
    Dim n As New NetOf("pi>ts", "ts>pa1", "ts>pb1", "pa1>ta", "pb1>tb", "ta>pa2", "tb>pb2", "pa2>tj", "pb2>tj", "tj>po")
    Dim reduce As New PNMLWorkflowReduction()
    Dim s = All(n.Net)
    Dim steps As Integer = 0
    ' Run is repeated until it reports no change, and the expected count above 1 means a single
    ' run does not reduce the whole net.
    While Run(reduce, s)
      steps += 1
    End While
    Assert.True(steps > 1)
    Assert.Equal(3, n.Net.Nodes.Count())
    Assert.True(n.Has("pi") AndAlso n.Has("po"))
    Dim t = CType(n.Net.trans.One, PNMLTransition)
    Assert.Same(n("pi"), t.Preset.One)
    Assert.Same(n("po"), t.Postset.One)
    Dim again As New NetOf("pi>ts", "ts>pa1", "ts>pb1", "pa1>ta", "pb1>tb", "ta>pa2", "tb>pb2", "pa2>tj", "pb2>tj", "tj>po")
    ' PNMLWorkflowReduceAll on a fresh copy of the same net reaches the same 3 nodes in one
    ' successful run.
    Assert.True(Run(New PNMLWorkflowReduceAll(), All(again.Net)))
    Assert.Equal(3, again.Net.Nodes.Count())
  End Sub

  <Fact>
  Public Sub WorkflowReductionKeepsAWorkflowNetSoARedoLoopEndsAsSourceTransitionSink()
    Dim n As New NetOf("pi>t1", "t1>p", "p>t2", "t2>po")
    Dim r = Trans(n.Net, 300, 200)
    ' r is joined to p by a single biflow arc, forming a loop off the path from pi to po.
    Dim redo As New PNMLTransPlaceArc("biflow", r, CType(n("p"), PNMLPlace))
    Assert.True(Run(New PNMLWorkflowReduceAll(), All(n.Net)))
    Assert.Equal(3, n.Net.Nodes.Count())
    Dim t = CType(n.Net.trans.One, PNMLTransition)
    Assert.Same(n("pi"), t.Preset.One)
    Assert.Same(n("po"), t.Postset.One)
  End Sub

  <Fact>
  Public Sub WorkflowReductionRefusesNetsThatAreNotWorkflowNets()
    ' pi and pj both lack an input, so the net has two sources.
    Dim twoSources As New NetOf("pi>t", "pj>t", "t>pm", "pm>u", "u>po")
    Assert.False(Applies(New PNMLWorkflowReduction(), All(twoSources.Net)))
    ' v feeds pm but has no input itself, so it lies off the path that starts at pi.
    Dim offPath As New NetOf("pi>t", "t>pm", "pm>u", "u>po", "v>pm")
    Assert.False(Applies(New PNMLWorkflowReduction(), All(offPath.Net)))
  End Sub
End Class
