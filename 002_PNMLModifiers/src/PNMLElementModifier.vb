' Base for modifiers that act on one net element at a time, gated by applies before apply. Its
' random generator is shared by all subclasses and is separate from PNMLModifier's.
Imports PNML

Namespace PNMLModifiers
  Public MustInherit Class PNMLElementModifier
    Public MustOverride Function applies(ByVal elem As PNMLNetElement) As Boolean
    Public MustOverride Sub apply(ByVal elem As PNMLNetElement)

    Protected Sub New()
      MyBase.new()
    End Sub

    Protected Shared ReadOnly Property rndGen() As PNMLUtilities.IUniform01RandomGenerator
      Get
        Return _rndGen
      End Get
    End Property
    Private Shared _rndGen As PNMLUtilities.Uniform01RandomGenerator = New PNMLUtilities.Uniform01RandomGenerator
  End Class
End Namespace
