' Base of the selection modifiers: subclasses supply applies and apply. Execute clones the
' selection, runs apply on the clone and returns it, leaving the input untouched.
Imports PNML
Imports PNML.PNMLNetElement

Namespace PNMLModifiers
  Public MustInherit Class PNMLModifier
    Implements IPNMLModifier


    Protected MustOverride Function applies( _
      ByVal sel As IPNMLSelectionRO) As Boolean _
      Implements IPNMLModifier.Applies

    Protected MustOverride Sub apply(ByVal sel As IPNMLSelection) _
    Implements IPNMLModifier.Apply

    Protected Function Execute(ByVal sel As IPNMLSelectionRO) As IPNMLSelection _
    Implements IPNMLModifier.Execute
      ' The clone keeps apply from changing the read-only input.
      Dim selNew As IPNMLSelection = sel.Clone
      apply(selNew)
      Return selNew
    End Function

    Protected Sub New()
      MyBase.New()
    End Sub

    Protected Shared ReadOnly Property rndGen() As PNMLUtilities.IUniform01RandomGenerator
      Get
        Return _rndGen
      End Get
    End Property

    ''' <summary>
    ''' One generator serves all PNMLModifier subclasses, e.g. PNMLRandomModifier's choice of
    ''' member.
    ''' </summary>
    Private Shared _rndGen As PNMLUtilities.Uniform01RandomGenerator = New PNMLUtilities.Uniform01RandomGenerator
  End Class
End Namespace
