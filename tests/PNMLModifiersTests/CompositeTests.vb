Imports PNMLModifiers.Collections

''' <summary>Composite and meta modifiers, on places counting tokens.</summary>
Public Class CompositeTests
  ''' <summary>
  ''' In these tests each run adds one token to every selected place, as the sequential test
  ''' counting to 2 shows.
  ''' </summary>
  Private Shared Function addToken() As IPNMLModifier
    Return New PNMLEachElementModifier(New PNMLSetNrOfTokens(1))
  End Function

  Private Shared Function removeToken() As IPNMLModifier
    Return New PNMLEachElementModifier(New PNMLSetNrOfTokens(-1))
  End Function

  ''' <summary>Holds while the selection has a place with at least n tokens.</summary>
  Private Shared Function hasTokens(ByVal n As Integer) As PNMLProperties.IPNMLProperty
    ' The property is the applicability of removing n tokens, so it holds only while some selected
    ' place could give up n tokens.
    Return New PNMLApplies(New PNMLEachElementModifier(New PNMLSetNrOfTokens(-n)))
  End Function

  Private Shared Function never() As IPNMLModifier
    ' A NonModifier built with False never applies, so composites must skip or stop at it.
    Return New PNMLNonModifier(False)
  End Function

  <Fact>
  Public Sub SequentialRunsEveryMemberThatApplies()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    ' The never member is skipped while both adders run, giving 2 tokens. A sequence whose only
    ' member never applies does not apply itself.
    Assert.True(Run(New PNMLSequentialModifier({addToken(), never(), addToken()}), Sel(net, p)))
    Assert.Equal(2, p.Marking.Count())
    Assert.False(Applies(New PNMLSequentialModifier({never()}), Sel(net, p)))
  End Sub

  <Fact>
  Public Sub RandomRunsOneMemberThatApplies()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    ' Only the middle member applies, so the random pick must be it and exactly one token is
    ' added. An empty member list does not apply.
    Assert.True(Run(New PNMLRandomModifier({never(), addToken(), never()}), Sel(net, p)))
    Assert.Equal(1, p.Marking.Count())
    Assert.False(Applies(New PNMLRandomModifier({}), Sel(net, p)))
  End Sub

  <Fact>
  Public Sub FixedPointRepeatsWhileTheFirstMemberApplies()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0, tokens:=3)
    ' Removal repeats while it applies: 3, then 2, then 1, then 0, where removing a token no
    ' longer applies.
    Assert.True(Run(New PNMLFixedPointModifier({removeToken()}), Sel(net, p)))
    Assert.Equal(0, p.Marking.Count())
  End Sub

  <Fact>
  Public Sub UntilWhileAndIfFollowTheirProperty()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    ' Tokens are added until the place has 3: 0, 1, 2, 3. Asked again, the property already holds,
    ' so the modifier does not apply.
    Assert.True(Run(New PNMLUntilPropertyHolds(hasTokens(3), {addToken()}), Sel(net, p)))
    Assert.Equal(3, p.Marking.Count())
    Assert.False(Applies(New PNMLUntilPropertyHolds(hasTokens(3), {addToken()}), Sel(net, p)))
    ' Removal runs while at least 2 tokens remain: 3 to 2, then 2 to 1, where hasTokens(2) fails.
    Assert.True(Run(New PNMLWhilePropertyHolds(hasTokens(2), {removeToken()}), Sel(net, p)))
    Assert.Equal(1, p.Marking.Count())
    ' With 1 token, hasTokens(2) fails and the If does not apply. hasTokens(1) holds, so both
    ' adders run and the count goes from 1 to 3.
    Assert.False(Applies(New PNMLIfPropertyHolds(hasTokens(2), {addToken()}), Sel(net, p)))
    Assert.True(Run(New PNMLIfPropertyHolds(hasTokens(1), {addToken(), addToken()}), Sel(net, p)))
    Assert.Equal(3, p.Marking.Count())
  End Sub

  <Fact>
  Public Sub ConditionalAndStopsAtTheFirstFailureAndOrRunsTheFirstSuccess()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    ' The first adder runs and never fails, so the third adder is not reached and the count is 1.
    ' When the failing member comes first, the whole And does not apply.
    Assert.True(Run(New PNMLConditionalAndModifier({addToken(), never(), addToken()}), Sel(net, p)))
    Assert.Equal(1, p.Marking.Count())
    Assert.False(Applies(New PNMLConditionalAndModifier({never(), addToken()}), Sel(net, p)))
    ' The Or runs only the first member that applies: one adder, so the count goes from 1 to 2.
    Assert.True(Run(New PNMLConditionalOrModifier({never(), addToken(), addToken()}), Sel(net, p)))
    Assert.Equal(2, p.Marking.Count())
  End Sub

  <Fact>
  Public Sub SelectiveWorksOnTheMatchingPartAndPassesItsChangesBack()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim t = Trans(net, 100, 0)
    Dim s = Sel(net, p, t)
    ' Only the places part of the selection is handed to the clearing modifier, and its change
    ' comes back to s. p is dropped and t stays.
    Dim placesOnly As New PNMLSelectiveModifier(New PNMLClearSelection(), Function(e) TypeOf e Is PNMLPlace)
    Assert.True(Run(placesOnly, s))
    Assert.Equal(New PNMLNetElement() {t}, CType(s, PNMLSelection).ToArray())
    ' With no place left in the selection, the selective modifier does not apply.
    Assert.False(Applies(placesOnly, s))
  End Sub

  <Fact>
  Public Sub SelConditionalAndInitialAskTheirCriterionFirst()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    ' The criterion asks for more than one selected element, so a one-place selection fails before
    ' the token adder is consulted.
    Dim big As New PNMLSelConditionalModifier(addToken(), Function(s) s.Count() > 1)
    Assert.False(Applies(big, Sel(net, p)))
    ' The net already holds p, so the initial modifier does not apply. On an empty document it
    ' builds a source place, a transition and a sink place: 3 nodes.
    Assert.False(Applies(New PNMLInitialModifier(New PNMLTrivialPWorkflowWithToken()), Sel(net)))
    Dim empty As New PNMLDocument()
    Assert.True(Run(New PNMLInitialModifier(New PNMLTrivialPWorkflowWithToken()), Sel(empty)))
    Assert.Equal(3, empty.Nodes.Count())
  End Sub

  <Fact>
  Public Sub UntilSameSelectionEndsWhenNoMemberChangesTheSelection()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim a = Flow(p, Trans(net, 100, 0))
    Dim s = Sel(net, p, a.transNode)
    ' AddArcsBetween puts the arc joining p and t into the selection. A second pass adds nothing,
    ' so the loop ends with p, t and a.
    Assert.True(Run(New PNMLUntilSameSelectionModifier({New PNMLAddArcsBetween()}), s))
    Assert.Equal(New PNMLNetElement() {p, a.transNode, a}, CType(s, PNMLSelection).ToArray())
  End Sub

  <Fact>
  Public Sub EachElementAsSelectionWorksOnEachElementAlone()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim t1 = Trans(net, 100, 0)
    Dim t2 = Trans(net, 100, 100)
    Flow(p, t1)
    Flow(p, t2)
    Dim s = Sel(net, t1, t2)
    ' Each transition is handed alone to ChangeToSubnet, which yields two pages. The selection
    ' ends with two nodes.
    Assert.True(Run(New PNMLEachElementAsSelModifier(New PNMLChangeToSubnet()), s))
    Assert.Equal(2, Count(Of PNMLPage)(net))
    Assert.Equal(2, s.Nodes.Count())
    ' A selection of the single place p does not apply.
    Assert.False(Applies(New PNMLEachElementAsSelModifier(New PNMLChangeToSubnet()), Sel(net, p)))
  End Sub

  <Fact>
  Public Sub TestedOnPrimaryChangesTheWholeSelectionWhenThePrimaryQualifies()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim t = Trans(net, 100, 0)
    Dim a = Flow(t, p)
    Dim b = Flow(p, t)
    ' The factory takes the element to treat as primary, so the same reset modifier can be tested
    ' with a place and with an arc.
    Dim toReset = Function(first As PNMLNetElement) New PNMLTestedOnPrimaryModifier(New PNMLEachElementModifier(New PNMLChangeChannelArcType("reset")), Primary(first))
    ' With place p as primary the modifier does not apply. With arc a as primary, every arc in the
    ' selection, a and b, becomes "reset".
    Assert.False(Applies(toReset(p), Sel(net, a, b)))
    Assert.True(Run(toReset(a), Sel(net, a, b)))
    Assert.Equal({"reset", "reset"}, {a.FullType, b.FullType})
  End Sub

  <Fact>
  Public Sub WithDeselectedPrimaryLeavesThePrimaryOut()
    Dim net As New PNMLDocument()
    Dim p = Place(net, 0, 0)
    Dim t = Trans(net, 100, 0)
    Dim s = Sel(net, p, t)
    ' t leaves the selection before ConnectHere runs, so only p is joined to t. p becomes t's
    ' preset and t gets no arc to itself.
    Assert.True(Run(New PNMLWithDeselectedPrimaryModifier(New PNMLConnectHere(Primary(t))), s))
    Assert.False(s.Contains(t))
    Assert.Equal(New PNMLRefOrPlace() {p}, t.Preset.ToArray())
    Assert.True(t.Postset.IsEmpty())
  End Sub

  <Fact>
  Public Sub NonModifierChangesNothing()
    Dim net As New PNMLDocument()
    Dim s = Sel(net, Place(net, 0, 0))
    ' The modifier applies, but the selection and the net keep their one element each.
    Assert.True(Run(New PNMLNonModifier(True), s))
    Assert.Equal(1, s.Count())
    Assert.Equal(1, net.Nodes.Count())
  End Sub

  <Fact>
  Public Sub ValidEmbeddingsMapAPatternOntoMatchingNodesAndArcs()
    Dim pattern As New PNMLDocument()
    Dim p = Place(pattern, 0, 0)
    Dim t = Trans(pattern, 100, 0)
    Dim a = Flow(p, t)
    Dim net As New PNMLDocument()
    Dim p1 = Place(net, 0, 0)
    Dim t1 = Trans(net, 100, 0)
    Dim p2 = Place(net, 200, 0)
    Dim a1 = Flow(p1, t1)
    Flow(t1, p2)
    ' Both found embeddings map the pattern's p, t and a onto p1, t1 and a1, and no two pattern
    ' elements share an image.
    Dim found = PNMLValidEmbeddings.All(Sel(pattern, p, t, a), net.Nodes, True)
    Assert.False(found.Count = 0)
    For Each e As PNMLEmbedding In found
      Assert.Equal(New PNMLNetElement() {p1, t1, a1}, {e.Of(p), e.Of(t), e.Of(a)})
      Assert.True(e.IsInjective)
    Next
    ' Without the arc in the pattern, the test expects two embeddings. The net has two places for
    ' p and one transition for t.
    Assert.Equal(2, PNMLValidEmbeddings.All(Sel(pattern, p, t), net.Nodes, False).Count)
    Dim all As New PNMLEmbeddings()
    all.AddRange(found)
    ' The clone of the collected embeddings keeps their count.
    Assert.Equal(found.Count, all.Clone().Count())
  End Sub
End Class
