Namespace PNMLUtilities
  ''' <summary>
  ''' A source of numbers uniformly spread over [0, 1).
  ''' </summary>
  Public Interface IUniform01RandomGenerator
    Function NextDouble() As Double
  End Interface

  ''' <summary>
  ''' Wraps one System.Random, so every call to NextDouble draws from the same sequence.
  ''' </summary>
  Public Class Uniform01RandomGenerator
    Implements IUniform01RandomGenerator

    ''' <summary>
    ''' Built once per generator, so successive draws continue one sequence instead of each call
    ''' starting a new one.
    ''' </summary>
    Private ReadOnly _random As New Random()

    Public Function NextDouble() As Double Implements IUniform01RandomGenerator.NextDouble
      Return _random.NextDouble()
    End Function
  End Class
End Namespace

Namespace PNMLProperties
  ''' <summary>
  ''' A yes-or-no test made on a read-only selection of the net.
  ''' </summary>
  Public Interface IPNMLProperty
    Function Applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
  End Interface

  Public MustInherit Class PNMLProperty
    Implements IPNMLProperty

    ''' <summary>
    ''' The base adds no behaviour of its own; each subclass must supply the test.
    ''' </summary>
    Public MustOverride Function Applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean Implements IPNMLProperty.Applies
  End Class
End Namespace
