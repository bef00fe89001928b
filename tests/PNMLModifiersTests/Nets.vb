''' <summary>Builds the small nets the tests run on.</summary>
Public Module Nets
  ''' <summary>
  ''' Each token is its own new token content, so tokens:=3 gives a marking count of 3.
  ''' </summary>
  Public Function Place(ByVal net As PNMLNet, ByVal x As Integer, ByVal y As Integer, Optional ByVal tokens As Integer = 0) As PNMLPlace
    Dim p As New PNMLPlace(False, False, New Point(x, y), PNMLNode.DefaultSize, net)
    For i As Integer = 1 To tokens
      p.Marking.Add(New PNMLTokenContent())
    Next
    Return p
  End Function

  Public Function Trans(ByVal net As PNMLNet, ByVal x As Integer, ByVal y As Integer) As PNMLTransition
    Return New PNMLTransition(False, New Point(x, y), PNMLNode.DefaultSize, net)
  End Function

  ''' <summary>An arc carrying tokens from one node to the other.</summary>
  Public Function Flow(ByVal from As PNMLNode, ByVal [to] As PNMLNode) As PNMLTransPlaceArc
    ' The direction comes from the kind of the first node. A transition first gives an outflow;
    ' otherwise the first node must be a place and the second a transition, or the casts fail.
    If TypeOf from Is PNMLTransition Then Return New PNMLTransPlaceArc("outflow", CType(from, PNMLTransition), CType([to], PNMLRefOrPlace))
    Return New PNMLTransPlaceArc("inflow", CType([to], PNMLTransition), CType(from, PNMLRefOrPlace))
  End Function

  ''' <summary>
  ''' The elements go through Add one by one, so duplicates and Nothing are handled as a selection
  ''' handles them.
  ''' </summary>
  Public Function Sel(ByVal net As PNMLNet, ByVal ParamArray elems As PNMLNetElement()) As IPNMLSelection
    Dim result As New PNMLSelection(net)
    For Each e As PNMLNetElement In elems
      result.Add(e)
    Next
    Return result
  End Function

  Public Function All(ByVal net As PNMLNet) As IPNMLSelection
    Return net.ContentAsSelection
  End Function

  ''' <summary>Applies m when it applies, and says whether it did.</summary>
  Public Function Run(ByVal m As IPNMLModifier, ByVal s As IPNMLSelection) As Boolean
    If Not m.Applies(s) Then Return False
    m.Apply(s)
    Return True
  End Function

  Public Function Applies(ByVal m As IPNMLModifier, ByVal s As IPNMLSelectionRO) As Boolean
    Return m.Applies(s)
  End Function

  Public Function Count(Of T)(ByVal net As PNMLNet) As Integer
    ' Counts the net's content elements of kind T, as the arc and page counts in the tests rely
    ' on.
    Return CType(net.ContentAsSelection, PNMLSelection).OfType(Of T)().Count()
  End Function

  Public Function Primary(ByVal e As PNMLNetElement) As PNMLNetElementProvider
    ' The lambda captures e, so the provider gives the same element on every call, or Nothing when
    ' built from Nothing.
    Return Function() e
  End Function
End Module
