Imports PNML

Namespace PNMLModifiers
  ''' <summary>
  ''' Adds the given number of tokens, or removes that many at random when the number is negative.
  ''' </summary>
  Public Class PNMLSetNrOfTokens
    Inherits PNMLElementModifier
    Public Sub New(ByVal nrTokensToAdd As Integer)
      _nrTokensToAdd = nrTokensToAdd
    End Sub

    Public Overrides Function applies(ByVal elem As PNMLNetElement) As Boolean
      ' Only RefOrPlace or places are suited
      If Not TypeOf (elem) Is PNMLRefOrPlace Then Return False
      Dim pla As PNMLPlace = CType(elem, PNMLRefOrPlace).MyPlace
      ' only nets having the capacitance property may have tokens
      If Not pla.CanHaveTokens Then Return False
      ' No tokens can be added to a case sensitive place
      If pla.IsCaseSensitive AndAlso _nrTokensToAdd > 0 Then Return False
      ' if no new tokens are to be added, then a place has this modification already
      If _nrTokensToAdd = 0 Then Return False
      ' we can only make this modification if the place has at least the number of tokens
      ' to be removed, when nr is negative
      Return pla.Marking.Count + _nrTokensToAdd >= 0
    End Function

    ''' <summary>
    ''' Example: a place with 3 tokens and -2 is left with 1, chosen by random removals. With -5 it
    ''' does not apply, since 3 - 5 &lt; 0.
    ''' </summary>
    Public Overrides Sub apply(ByVal elem As PNMLNetElement)
      ' tests should have been made before
      If Not applies(elem) Then Exit Sub
      Dim pla As PNMLPlace = CType(elem, PNMLRefOrPlace).MyPlace
      If _nrTokensToAdd > 0 Then
        For i As Integer = 1 To _nrTokensToAdd
          pla.Marking.Add(New PNMLTokenContent)
        Next
      Else
        For i As Integer = 1 To -_nrTokensToAdd
          pla.Marking.RemoveAny(rndGen)
        Next
      End If
    End Sub

    'Does not support tokens with types and values
    Private _nrTokensToAdd As Integer
  End Class
End Namespace
