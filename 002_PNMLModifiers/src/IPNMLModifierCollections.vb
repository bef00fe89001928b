' Read-only and write-only collection contracts for embeddings and modifiers, combined by
' inheritance into full and countable variants. The enumerator and enumerable interfaces follow
' the GetEnumerator, MoveNext and Current pattern, which is what lets For Each walk Members in
' PNMLCompositeModifier. Random choice goes through Any with an IUniform01RandomGenerator, and the
' delegates at the end describe per-item tests and mappings.
Imports System.Diagnostics.Debug
Imports PNMLUtilities

Namespace PNMLModifiers
  Namespace Collections
    
#Region " PNML enumerator definitions "
    ' Operations
    Public Interface IPNMLEmbeddingEnumerator
#Region " Methods and properties "
      ''' <summary>
      ''' Must return False once the items are used up, because For Each loops stop on that result.
      ''' </summary>
      Function MoveNext() As Boolean
      ''' <summary>
      ''' Valid only after a call to MoveNext has returned True.
      ''' </summary>
      ReadOnly Property Current() As PNMLEmbedding
      Sub Reset()
#End Region
    End Interface

    Public Interface IPNMLEmbeddingEnumerable
#Region " Methods and properties "
      ''' <summary>
      ''' Each call returns a new enumerator, so nested or repeated loops over the same collection
      ''' do not share a position.
      ''' </summary>
      Function GetEnumerator() As IPNMLEmbeddingEnumerator
#End Region
    End Interface

    Public Interface IPNMLEmbeddingsCountableRO
      Inherits IPNMLEmbeddingsRO
#Region " Methods and properties "
      ''' <summary>
      ''' Only the countable variants expose Count; plain read-only collections can still be tested
      ''' with IsEmpty and IsSingleton.
      ''' </summary>
      Function Count() As Integer
#End Region
    End Interface

    Public Interface IPNMLEmbeddingsRO
      Inherits IPNMLEmbeddingEnumerable
#Region " Methods and properties "
      ''' <summary>
      ''' Picks one contained embedding using the given generator; callers should check IsEmpty
      ''' first, as PNMLRandomModifier does for modifiers.
      ''' </summary>
      Function Any(ByVal gen As IUniform01RandomGenerator) As PNMLEmbedding
      Function Contains(ByVal value As PNMLEmbedding) As Boolean

      ''' <summary>
      ''' Returns the concrete collection type, so the copy can be changed without touching the
      ''' original.
      ''' </summary>
      Function Clone() As PNMLEmbeddings
      Function IsSingleton() As Boolean
      Function IsEmpty() As Boolean
#End Region
    End Interface

    Public Interface IPNMLEmbeddingsWO
#Region " Methods and properties "
      Sub Add(ByVal value As PNMLEmbedding)
      Sub Remove(ByVal value As PNMLEmbedding)
      ''' <summary>
      ''' Takes any enumerable, so the items of one collection can be appended to another.
      ''' </summary>
      Sub AddRange(ByVal items As IPNMLEmbeddingEnumerable)
      Sub Clear()
#End Region
    End Interface

    Public Interface IPNMLIModifierEnumerator
#Region " Methods and properties "
      Function MoveNext() As Boolean
      ReadOnly Property Current() As IPNMLModifier
      Sub Reset()
#End Region
    End Interface

    Public Interface IPNMLIModifierEnumerable
#Region " Methods and properties "
      Function GetEnumerator() As IPNMLIModifierEnumerator
#End Region
    End Interface

    ''' <summary>
    ''' Adds weights to the enumerable modifiers; AddWeightedSet merges another set through its
    ''' read-only view.
    ''' </summary>
    Public Interface IPNMLIModifierWeightedSet
      Inherits IPNMLIModifierWeightedSetReadOnly, IPNMLIModifierEnumerable
#Region " Methods and properties "
      Sub SetWeight(ByVal elem As IPNMLModifier, ByVal n As Double)
      Sub Clear()
      Sub AddWeightedSet(ByVal WeightedSet As IPNMLIModifierWeightedSetReadOnly)
#End Region
    End Interface

    Public Interface IPNMLIModifierWeightedSetReadOnly
      Inherits IPNMLIModifierEnumerable
#Region " Methods and properties "
      Function IsEmpty() As Boolean
      Function Weight(ByVal elem As IPNMLModifier) As Double
      ReadOnly Property TotalWeight() As Double
      ''' <summary>
      ''' Uses the generator to choose among the members; TotalWeight gives the sum of the weights.
      ''' </summary>
      Function Any(ByVal gen As IUniform01RandomGenerator) As IPNMLModifier
#End Region
    End Interface

    Public Interface IPNMLIModifiersCountableRO
      Inherits IPNMLIModifiersRO
#Region " Methods and properties "
      Function Count() As Integer
#End Region
    End Interface

    Public Interface IPNMLIModifiersRO
      Inherits IPNMLIModifierEnumerable
#Region " Methods and properties "
      ''' <summary>
      ''' PNMLRandomModifier calls this on a set of the members that apply, after ruling out the
      ''' empty case.
      ''' </summary>
      Function Any(ByVal gen As IUniform01RandomGenerator) As IPNMLModifier
      Function Contains(ByVal value As IPNMLModifier) As Boolean

      ''' <summary>
      ''' Returns a new PNMLIModifiers that can be changed without affecting the source.
      ''' </summary>
      Function Clone() As PNMLIModifiers
      Function IsSingleton() As Boolean
      Function IsEmpty() As Boolean
#End Region
    End Interface

    Public Interface IPNMLIModifiersWO
#Region " Methods and properties "
      Sub Add(ByVal value As IPNMLModifier)
      Sub Remove(ByVal value As IPNMLModifier)
      Sub AddRange(ByVal items As IPNMLIModifierEnumerable)
      Sub Clear()
#End Region
    End Interface

    ''' <summary>
    ''' Both halves in one: what PNMLIModifiers and PNMLEmbeddings implement.
    ''' </summary>
    Public Interface IPNMLIModifiers
      Inherits IPNMLIModifiersRO, IPNMLIModifiersWO
    End Interface

    Public Interface IPNMLIModifiersCountable
      Inherits IPNMLIModifiers, IPNMLIModifiersCountableRO
    End Interface

    Public Interface IPNMLEmbeddings
      Inherits IPNMLEmbeddingsRO, IPNMLEmbeddingsWO
    End Interface

    Public Interface IPNMLEmbeddingsCountable
      Inherits IPNMLEmbeddings, IPNMLEmbeddingsCountableRO
    End Interface
#End Region

#Region " Predicates "
    ''' <summary>
    ''' Per-item tests and mappings used to filter or transform the collections above.
    ''' </summary>
    Public Delegate Function PNMLEmbeddingPredicate( _
  ByVal value As PNMLEmbedding) As Boolean

    Public Delegate Function IPNMLModifierPredicate( _
      ByVal value As IPNMLModifier) As Boolean
#End Region

#Region " Transformers "
    Public Delegate Function PNMLEmbeddingTransformer( _
  ByVal value As PNMLEmbedding) As PNMLEmbedding

    Public Delegate Function IPNMLModifierTransformer( _
      ByVal value As IPNMLModifier) As IPNMLModifier
#End Region

  End Namespace
End Namespace
