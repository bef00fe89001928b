' Base for modifiers that act on a primary element obtained from a callback.
Imports PNML

Namespace PNMLModifiers
  Public MustInherit Class PNMLModifierWithPrimarySelector
    Inherits PNMLModifier

    Protected Sub New(ByVal primarySelector As PNMLNetElementProvider)
      MyBase.New()

      _primarySelector = primarySelector
    End Sub

    ''' <summary>
    ''' Invokes the provider on each read, so two reads may yield different elements; returns
    ''' Nothing when no provider was given.
    ''' </summary>
    Protected ReadOnly Property Primary() As PNMLNetElement
      Get
        If _primarySelector Is Nothing Then Return Nothing
        Return _primarySelector.Invoke()
      End Get
    End Property

    Private _primarySelector As PNMLNetElementProvider
  End Class
End Namespace
