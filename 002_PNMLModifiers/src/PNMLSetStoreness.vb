' Sets the store flag of the place behind a place or place reference.
Imports PNML
Namespace PNMLModifiers

Public Class PNMLSetStoreness
  Inherits PNMLElementModifier

  Public Sub New(ByVal mustBeStore As Boolean)
    _mustBeStore = mustBeStore
  End Sub

  Public Overrides Function applies(ByVal elem As PNMLNetElement) As Boolean
    ' Xor holds only when the flag differs from the wanted value, so applying twice changes
    ' nothing the second time.
    Return TypeOf (elem) Is PNMLRefOrPlace AndAlso _
           (CType(elem, PNMLRefOrPlace).MyPlace.IsStore Xor _mustBeStore)
  End Function

  Public Overrides Sub apply(ByVal elem As PNMLNetElement)
    If Not applies(elem) Then Exit Sub
    CType(elem, PNMLRefOrPlace).MyPlace.IsStore = _mustBeStore
  End Sub

  Private _mustBeStore As Boolean
End Class

End Namespace
