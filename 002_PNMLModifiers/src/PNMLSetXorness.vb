Imports PNML

Namespace PNMLModifiers

Public Class PNMLSetXorness
  Inherits PNMLElementModifier

  Public Sub New(ByVal mustBeXor As Boolean)
    _mustBeXor = mustBeXor
  End Sub

  Public Overrides Function applies(ByVal elem As PNMLNetElement) As Boolean
    ' Applies only when IsXor differs from _mustBeXor, so repeated runs change nothing.
    Return TypeOf (elem) Is PNMLTransition AndAlso _
           (CType(elem, PNMLTransition).IsXor Xor _mustBeXor)
  End Function

  ''' <summary>
  ''' Guarding with applies skips non-transitions, so the CType cast below only ever runs on a
  ''' PNMLTransition.
  ''' </summary>
  Public Overrides Sub apply(ByVal elem As PNMLNetElement)
    If Not applies(elem) Then Exit Sub
    CType(elem, PNMLTransition).IsXor = _mustBeXor
  End Sub

  ''' <summary>
  ''' Set once in the constructor; for example, False clears IsXor on XOR transitions and skips
  ''' those that are already non-XOR.
  ''' </summary>
  Private _mustBeXor As Boolean
End Class

End Namespace
