''' <summary>Node kinds, tokens and the properties built on modifiers.</summary>
Public Class NodeTests
  ''' <summary>
  ''' Each modifier's applies reports whether apply would change the element: once apply has set the
  ''' flag on t, the same modifier no longer applies, so a call that would change nothing is
  ''' refused.
  ''' </summary>
  <Fact>
  Public Sub TimednessAndXornessChangeOnlyWhereTheyDiffer()
    Dim net As New PNMLDocument()
    Dim t = Trans(net, 0, 0)
    Dim timed As New PNMLSetTimedness(True)
    Assert.True(timed.applies(t))
    timed.apply(t)
    Assert.True(t.IsTimed)
    Assert.False(timed.applies(t))
    ' XOR is set through PNMLEachElementModifier over a one-element selection, so the wrapper must
    ' pass the selected element on to the inner modifier for t to become XOR.
    Assert.True(Run(New PNMLEachElementModifier(New PNMLSetXorness(True)), Sel(net, t)))
    Assert.True(t.IsXor)
    ' An XOR transition takes no time.
    Assert.False(New PNMLSetTimedness(False).applies(t))
    ' Xorness belongs to transitions, so the modifier does not apply to a place.
    Assert.False(New PNMLSetXorness(True).applies(Place(net, 0, 0)))
  End Sub

  <Fact>
  Public Sub CaseSensitivityAndStorenessChangeThePlaceReferredTo()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim page As New PNMLPage(New Point(100, 0), PNMLNode.DefaultSize, net)
    ' The pin comes from the single virtual arc made by connecting p to the page as an inflow; the
    ' asserts that follow show that modifiers applied to the pin act on p.
    Dim pin = Connecting.Connect(p, page, "inflow").ArcsVirtual.One.Pin
    Dim sensitive As New PNMLSetCaseSensitivity(True)
    Assert.True(sensitive.applies(pin))
    sensitive.apply(pin)
    Assert.True(p.IsCaseSensitive)
    Dim store As New PNMLSetStoreness(True)
    store.apply(pin)
    Assert.True(p.IsStore)
    ' The store flag was set through the pin, and the same modifier tested on p itself no longer
    ' applies because p is already a store.
    Assert.False(store.applies(p))
    ' A store holds no cases.
    Assert.False(New PNMLSetCaseSensitivity(False).applies(p))
  End Sub

  <Fact>
  Public Sub TokensAreAddedAndRemovedWithinTheirRules()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim add As New PNMLSetNrOfTokens(1)
    Dim remove As New PNMLSetNrOfTokens(-1)
    ' Removing a token is refused while p holds none.
    Assert.False(remove.applies(p))
    add.apply(p)
    add.apply(p)
    remove.apply(p)
    ' Two additions and one removal leave 2 - 1 = 1 token.
    Assert.Equal(1, p.Marking.Count())
    ' Once p is case sensitive, adding is refused while removing still applies, and a change of
    ' zero does not apply.
    p.IsCaseSensitive = True
    Assert.False(add.applies(p))
    Assert.True(remove.applies(p))
    Assert.False(New PNMLSetNrOfTokens(0).applies(p))
    ' As a store, p also refuses removal of its remaining token.
    p.IsStore = True
    Assert.False(remove.applies(p))
  End Sub

  ''' <summary>
  ''' Only source gets a token: fed has an input arc from t and marked already holds 2, so the
  ''' expected counts are {1, 0, 2}.
  ''' </summary>
  <Fact>
  Public Sub InitialMarkingMarksUnmarkedPlacesWithNoInput()
    Dim net As New PNMLDocument()
    Dim source = Place(net, 0, 0)
    Dim t = Trans(net, 100, 0)
    Dim fed = Place(net, 200, 0)
    Dim marked = Place(net, 0, 100, tokens:=2)
    Flow(source, t)
    Flow(t, fed)
    Dim s = All(net)
    Assert.True(Run(New PNMLAddInitialMarking(), s))
    Assert.Equal({1, 0, 2}, {source.Marking.Count(), fed.Marking.Count(), marked.Marking.Count()})
    ' With only a transition selected there is no place to mark, so the modifier does not apply.
    Assert.False(Applies(New PNMLAddInitialMarking(), Sel(net, t)))
  End Sub

  <Fact>
  Public Sub AppliesAndOnPrimarySelectorTellWhetherAModifierWould()
    Dim net As New PNMLDocument()
    Dim t = Trans(net, 0, 0)
    ' PNMLApplies turns a modifier into a test that holds when the wrapped modifier would change
    ' the selection, so setting timedness to False passes only after t is timed.
    Dim isTimed As New PNMLApplies(New PNMLEachElementModifier(New PNMLSetTimedness(False)))
    Assert.False(isTimed.Applies(Sel(net, t)))
    t.IsTimed = True
    Assert.True(isTimed.Applies(Sel(net, t)))
    Dim a = Flow(Place(net, 0, 0), t)
    Dim isInflow As New PNMLContainsArcType("inflow")
    ' PNMLOnPrimarySelector tests its inner selector on the primary element instead of the
    ' selection: a as primary is an inflow even with nothing selected, while t as primary, or no
    ' primary, gives False even when a is selected.
    Assert.True(New PNMLOnPrimarySelector(isInflow, Primary(a)).Applies(Sel(net)))
    Assert.False(New PNMLOnPrimarySelector(isInflow, Primary(t)).Applies(Sel(net, a)))
    Assert.False(New PNMLOnPrimarySelector(isInflow, Nothing).Applies(Sel(net, a)))
  End Sub
End Class
