' Tests the wrapped modifier on the primary element alone, as the base does, but then applies it
' to the whole given selection.
Imports PNML

Namespace PNMLModifiers
  Public Class PNMLTestedOnPrimaryModifier
    Inherits PNMLOnPrimaryModifier
    Sub New(ByVal m As IPNMLModifier, ByVal primarySelector As PNMLNetElementProvider)
      MyBase.New(m, primarySelector)
    End Sub
    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      modifier.Apply(sel)
    End Sub
  End Class

End Namespace
