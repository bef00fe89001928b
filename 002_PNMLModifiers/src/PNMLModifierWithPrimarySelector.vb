' Base for modifiers that act on one element supplied by a delegate. Primary invokes the delegate
' on every call, so the element can differ between calls. It returns Nothing when no delegate was
' given.
Imports PNML

Namespace PNMLModifiers
  Public MustInherit Class PNMLModifierWithPrimarySelector
    Inherits PNMLModifier
    Protected Sub New(ByVal primarySelector As PNMLNetElementProvider)
      _primarySelector = primarySelector
    End Sub

    Public Function Primary() As PNMLNetElement
      If _primarySelector Is Nothing Then Return Nothing
      Return _primarySelector.Invoke
    End Function

    Private ReadOnly _primarySelector As PNMLNetElementProvider


  End Class

End Namespace
