' Modifier that changes nothing and reports a fixed applicability, useful as a constant branch in
' composite modifiers.
Imports PNML

Namespace PNMLModifiers

  Public Class PNMLNonModifier
    Inherits PNMLModifier

    Public Sub New(ByVal applies As Boolean)
      MyBase.New()
      _applies = applies
    End Sub

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      Return _applies
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      ' DO NOTHING
    End Sub

    Private _applies As Boolean

  End Class

End Namespace
