' Runs a wrapped modifier only when a selection predicate holds; PNMLInitialModifier builds on it
' with an empty-net test.
Imports PNML

Namespace PNMLModifiers
  Public Class PNMLSelConditionalModifier
    Inherits PNMLModifier

    Public Sub New(ByVal m As IPNMLModifier, ByVal crit As PNMLSelectionPredicate)
      MyBase.New()

      modifier = m
      criterion = crit
    End Sub

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      ' Both the predicate and the wrapped modifier must accept the selection.
      If Not criterion(sel) OrElse Not modifier.Applies(sel) Then Return False
      Return True
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      ' Here only the predicate is checked before the wrapped modifier runs.
      If criterion(sel) Then modifier.Apply(sel)
    End Sub

    Private modifier As IPNMLModifier
    Private criterion As PNMLSelectionPredicate
  End Class
End Namespace
