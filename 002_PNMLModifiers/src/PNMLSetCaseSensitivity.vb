' Sets the case sensitivity of the place behind a place or place reference, where the place
' supports it.
Imports PNML
Namespace PNMLModifiers

Public Class PNMLSetCaseSensitivity
  Inherits PNMLElementModifier

  Public Sub New(ByVal caseSensitive As Boolean)
    _cased = caseSensitive
  End Sub

  Public Overrides Function applies(ByVal elem As PNMLNetElement) As Boolean
    ' Xor makes this True only when the current setting differs, e.g. sensitive with _cased False;
    ' after apply they match, so a repeat is a no-op.
    Return TypeOf (elem) Is PNMLRefOrPlace _
           AndAlso CType(elem, PNMLRefOrPlace).MyPlace.CanHaveCase _
           AndAlso (CType(elem, PNMLRefOrPlace).MyPlace.IsCaseSensitive Xor _cased)
  End Function

  Public Overrides Sub apply(ByVal elem As PNMLNetElement)
    If applies(elem) Then
      CType(elem, PNMLRefOrPlace).MyPlace.IsCaseSensitive = _cased
    End If
  End Sub

  Private _cased As Boolean
End Class

End Namespace
