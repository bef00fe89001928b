''' <summary>Selection and structure modifiers.</summary>
Public Class StructureTests
  <Fact>
  Public Sub SelectAllAndClearSelection()
    Dim net As New PNMLDocument()
    ' One place, one transition and the arc between them give the 3 elements selected.
    Flow(Place(net, 0, 0), Trans(net, 100, 0))
    Dim s = Sel(net)
    Assert.True(Run(New PNMLSelectAll(), s))
    Assert.Equal(3, s.Count())
    ' Once everything is selected, selecting all no longer applies.
    Assert.False(Applies(New PNMLSelectAll(), s))
    Assert.True(Run(New PNMLClearSelection(), s))
    Assert.True(s.IsEmpty())
  End Sub

  <Fact>
  Public Sub DeleteRemovesTheSelectionWithItsArcs()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim t = Trans(net, 100, 0)
    Flow(p, t)
    Dim s = Sel(net, p)
    ' Deleting p also removes its arc to t, so t alone is left in the net and the selection is
    ' empty.
    Assert.True(Run(New PNMLDelete(), s))
    Assert.True(s.IsEmpty())
    Assert.Equal(New PNMLNetElement() {t}, CType(net.ContentAsSelection, PNMLSelection).ToArray())
    Assert.False(Applies(New PNMLDelete(), s))
  End Sub

  <Fact>
  Public Sub DeletingAPlaceOfAPlaceXorPagePrunesItsLeftoverTransition()
    Dim net As New PNMLDocument()
    Dim p1 = Place(net, 0, 0)
    Dim p2 = Place(net, 0, 100)
    Dim t = Trans(net, 100, 50)
    Flow(p1, t)
    Flow(p2, t)
    Flow(t, Place(net, 200, 50))
    Dim s = Sel(net, t)
    ' The XOR page built for two inputs holds 3 transitions.
    Run(New PNMLChangeToPlaceXor(), s)
    Dim page = CType(s.Nodes.One, PNMLPage)
    Assert.Equal(3, Count(Of PNMLTransition)(page.net))
    ' Deleting p1 removes one of those transitions and leaves 2 reference places in the page.
    Run(New PNMLDelete(), Sel(net, p1))
    Assert.Equal(2, Count(Of PNMLTransition)(page.net))
    Assert.Equal(2, Count(Of PNMLReferencePlace)(page.net))
    ' The last transition feeding the place stays though its pin is gone.
    Run(New PNMLDelete(), Sel(net, p2))
    Assert.Equal(2, Count(Of PNMLTransition)(page.net))
  End Sub

  <Fact>
  Public Sub MergeArcsAddsTheTokensOfCoincidingArcs()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim t = Trans(net, 100, 0)
    Dim a = Flow(p, t)
    Dim b = Flow(p, t)
    Dim s = Sel(net, a, b)
    ' The two arcs from p to t become one: a is kept and consumes 1 + 1 = 2 tokens.
    Assert.True(Run(New PNMLMergeArcs(), s))
    Assert.Equal(New PNMLNetElement() {a}, CType(s, PNMLSelection).ToArray())
    Assert.Equal(2, a.NrTokensConsumed)
    Assert.Equal(1, Count(Of PNMLArc)(net))
    Dim c = Flow(t, p)
    ' c runs the other way and has a support point, so it does not coincide with a and cannot be
    ' merged with it.
    c.SupportPoints.Add(New Point(50, 50))
    Assert.False(Applies(New PNMLMergeArcs(), Sel(net, a, c)))
  End Sub

  <Fact>
  Public Sub MergeNodesLetsTheUnselectedNodeSwallowTheSelectedOne()
    Dim net As New PNMLDocument()
    Dim kept = Place(net, 0, 0)
    Dim eaten = Place(net, 10, 10)
    Dim t = Trans(net, 100, 0)
    Flow(kept, t)
    Dim a = Flow(eaten, t)
    Flow(t, Place(net, 200, 0))
    ' eaten is selected and kept is not; kept takes over eaten's arc to t, folding it into its own
    ' so the arc consumes 2 tokens, and kept joins the selection.
    Dim s = Sel(net, eaten, a, t)
    Assert.True(Run(New PNMLMergeNodes(), s))
    Assert.False(net.Nodes.Contains(eaten))
    Assert.True(s.Contains(kept))
    Dim arc = kept.ConnectingArcs.One
    Assert.Equal(2, arc.NrTokensConsumed)
    Assert.Equal(1, kept.ConnectingArcs.Count())
    ' A selection with only a transition has nothing to merge.
    Assert.False(Applies(New PNMLMergeNodes(), Sel(net, t)))
  End Sub

  <Fact>
  Public Sub ExtendWithDualsGivesEachNodeADualSuccessor()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim t = Trans(net, 100, 0)
    Dim s = Sel(net, p, t)
    ' p gets a new transition with p as its only input and no output, t gets one new successor,
    ' and the dual takes p's place in the selection.
    Assert.True(Run(New PNMLExtendWithDuals(), s))
    Dim dualOfP = CType(p.Postset.One, PNMLTransition)
    Assert.Equal(New PNMLRefOrPlace() {p}, dualOfP.Preset.ToArray())
    Assert.True(dualOfP.Postset.IsEmpty())
    Assert.Equal(1, t.Postset.Count())
    Assert.True(s.Contains(dualOfP))
    Assert.False(s.Contains(p))
  End Sub

  <Fact>
  Public Sub AddArcsBetweenAddsArcsBetweenSelectedNodes()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim a = Flow(p, Trans(net, 100, 0))
    Dim outside = Flow(p, Trans(net, 100, 100))
    ' Only p and the first transition are selected, so the arc between them joins the selection
    ' while the arc to the unselected transition stays out.
    Dim s = Sel(net, p, a.transNode)
    Assert.True(Run(New PNMLAddArcsBetween(), s))
    Assert.True(s.Contains(a))
    Assert.False(s.Contains(outside))
    ' Applies is False once that arc is selected, and also for a lone place with no selected
    ' partner.
    Assert.False(Applies(New PNMLAddArcsBetween(), s))
    Assert.False(Applies(New PNMLAddArcsBetween(), Sel(net, p)))
  End Sub

  <Fact>
  Public Sub DuplicateReplacesTheSelectionByACopy()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0, tokens:=1)
    Dim t = Trans(net, 100, 0)
    Dim a = Flow(p, t)
    Dim s = Sel(net, p, t, a)
    ' Copying p, t and a doubles the content to 6 elements; the selection now holds the copy,
    ' whose place keeps the token and its arc to the copied transition.
    Assert.True(Run(New PNMLDuplicate(), s))
    Assert.Equal(6, net.ContentAsSelection.Count())
    Assert.False(s.Contains(p))
    Dim copy = CType(s.Places.One, PNMLPlace)
    Assert.Equal(1, copy.Marking.Count())
    Assert.Equal(1, copy.Postset.Count())
    ' A selection holding only the arc does not apply.
    Assert.False(Applies(New PNMLDuplicate(), Sel(net, a)))
  End Sub
End Class
