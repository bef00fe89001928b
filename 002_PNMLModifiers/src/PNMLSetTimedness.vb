Imports PNML
Namespace PNMLModifiers

Public Class PNMLSetTimedness
  Inherits PNMLElementModifier

  Public Sub New(ByVal timed As Boolean)
    _timed = timed
  End Sub

  Public Overrides Function applies(ByVal elem As PNMLNetElement) As Boolean
    ' Only transitions that CanHaveTime qualify, and only when IsTimed differs from _timed.
    Return TypeOf (elem) Is PNMLTransition AndAlso CType(elem, PNMLTransition).CanHaveTime AndAlso _
        (CType(elem, PNMLTransition).IsTimed Xor _timed)
  End Function

  ''' <summary>
  ''' Calls applies first, so non-transitions, transitions that cannot have time, and transitions
  ''' already at the target are left unchanged.
  ''' </summary>
  Public Overrides Sub apply(ByVal elem As PNMLNetElement)
    If Not applies(elem) Then Exit Sub
    CType(elem, PNMLTransition).IsTimed = _timed
  End Sub

  ''' <summary>
  ''' The target timedness, fixed at construction; for example, True makes untimed transitions that
  ''' can have time timed and leaves timed ones alone.
  ''' </summary>
  Private _timed As Boolean
End Class

End Namespace
