Public Class SmokeTests
  <Fact>
  Public Sub SelectAllSelectsTheNet()
    Dim net As New PNMLDocument()
    Dim p As New PNMLPlace(False, False, New Point(0, 0), PNMLNode.DefaultSize, net)
    Dim t As New PNMLTransition(False, New Point(100, 0), PNMLNode.DefaultSize, net)
    Dim a As New PNMLTransPlaceArc("inflow", t, p)
    Dim sel As IPNMLSelection = New PNMLSelection(net)
    Dim m As IPNMLModifier = New PNMLSelectAll()
    Assert.True(m.Applies(sel))
    m.Apply(sel)
    Assert.Equal(3, sel.Count())
  End Sub
End Class
