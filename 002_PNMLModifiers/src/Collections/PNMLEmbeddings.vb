' Represents partial maps from pattern net elements to target net elements as immutable chains of
' pairs. It also gives lazy filter, map and concatenation views over sequences of such maps, and a
' duplicate-free list that stores them. A PNMLEmbedding grows only by wrapping an existing one
' with a new pair, so lookup, domain and range all walk the chain from the newest pair down to the
' empty root. IsExtensibleTo decides whether a pair may be added, and it matches arcs only once
' both their end nodes are mapped, so callers extend with nodes before arcs. Each view captures
' one enumerator when built and hands out that same instance every time.
Imports PNML
Imports PNML.Collections
Imports PNMLProperties
Imports PNMLUtilities
Namespace PNMLModifiers.Collections
	Public Class PNMLEmbedding
		'A PNMLEmbedding is like a partial mapping, that only takes values of its domain      
		Dim _source As PNMLNetElement = Nothing
		Dim _target As PNMLNetElement = Nothing
		Dim _rest As PNMLEmbedding = Nothing
		Dim _remainsInjective As Boolean
		Dim _isInjective As Boolean = True

		''' <summary>
		''' Walks the chain newest-first and returns the first matching target. An unmapped element
		''' reaches the root and gives Nothing, so Nothing means "not in the domain". Matching uses
		''' Is, so only the same instance counts.
		''' </summary>
		Default Public ReadOnly Property [Of](ByVal src As PNMLNetElement) As PNMLNetElement
			Get
				If src Is _source Then
					Return _target
				ElseIf _rest Is Nothing Then
					Return Nothing
				Else
					Return _rest(src)
				End If
			End Get
		End Property
		ReadOnly Property RemainsInjective() As Boolean
			Get
				Return _remainsInjective
			End Get
		End Property

		Public Sub New(ByVal remainsInjective As Boolean)
			'Initially new empty mapping.
			_remainsInjective = remainsInjective
		End Sub
		ReadOnly Property IsInjective() As Boolean
			Get
				Return _isInjective
			End Get
		End Property
		Public Sub New(ByVal emb As PNMLEmbedding, ByVal src As PNMLNetElement, ByVal tgt As PNMLNetElement)
			'Mapping extended with another pair.
			'No checks, assumes correctness, src not in domain(emb), tgt not in range(emb)
			_source = src
			_target = tgt
			_rest = emb
			' The injectivity requirement is fixed at the root and copied down every link.
			_remainsInjective = emb._remainsInjective
			' Equivalent to emb._isInjective AndAlso Not emb.Range.Contains(tgt), so once two
			' sources share a target the flag stays False for every later extension. Example:
			' {a→x} plus b→x gives False, and adding c→y afterwards still gives False.
			_isInjective = Not ((Not emb._isInjective) OrElse emb.Range.Contains(tgt))
		End Sub
		''' <summary>
		''' Builds a fresh list on each call by copying the rest's domain, so a chain of n pairs
		''' copies about n²/2 elements; the root contributes nothing.
		''' </summary>
		ReadOnly Property Domain() As IPNMLNetElementsRO
			Get
				Dim result As New PNMLNetElements()
				If _source IsNot Nothing Then result.Add(_source)
				If _rest IsNot Nothing Then result.AddRange(_rest.Domain)
				Return result
			End Get
		End Property

		ReadOnly Property Range() As IPNMLNetElementsRO
			Get
				Dim result As New PNMLNetElements()
				' Tests _source rather than _target so the root adds no Nothing entry to the
				' range.
				If _source IsNot Nothing Then result.Add(_target)
				If _rest IsNot Nothing Then result.AddRange(_rest.Range)
				Return result
			End Get
		End Property
		Private Shared Function nodeIsEmbeddableToInIsolation(ByVal src As PNMLNode, ByVal tgt As PNMLNode) As Boolean
			'In the current implementation this does not consider the nodes context.
			Return PNMLMergeNodes.CanSwallow(src, tgt)
		End Function

		''' <summary>
		''' Only directed channel arcs can be embedded; any other combinable type falls to the final
		''' Else and is rejected. The target must carry at least as many consumed and produced
		''' tokens as the source, so a source consuming 2 against a target consuming 1 fails.
		''' </summary>
		Private Shared Function arcIsEmbeddableToInIsolation(ByVal src As PNMLArc, ByVal tgt As PNMLArc) As Boolean
			'In the current implementation this does not consider the arcs context.
			If Not PNMLTransPlaceArc.CanCombineTypes(src.FullType, tgt.FullType) Then
				Return False
			ElseIf PNMLTransPlaceArc.IsDirectedChannelType(src.FullType) Then
				If src.NrTokensConsumed > tgt.NrTokensConsumed OrElse src.NrTokensProduced > tgt.NrTokensProduced Then Return False
			Else
				Return False
			End If
			Return True
		End Function
		Public Function IsExtensibleTo(ByVal src As PNMLNetElement, ByVal tgt As PNMLNetElement) As Boolean
			' Rejects a source that is already mapped. When injectivity is required it also
			' rejects a target that is already used.
			If (Me.Of(src) IsNot Nothing) OrElse (_remainsInjective AndAlso Me.Range.Contains(tgt)) Then Return False
			If TypeOf src Is PNMLNode AndAlso TypeOf (tgt) Is PNMLNode Then
				If Not nodeIsEmbeddableToInIsolation(DirectCast(src, PNMLNode), DirectCast(tgt, PNMLNode)) Then Return False
			ElseIf TypeOf src Is PNMLArc AndAlso TypeOf (tgt) Is PNMLArc Then
				Dim src1 As PNMLArc = DirectCast(src, PNMLArc)
				Dim tgt1 As PNMLArc = DirectCast(tgt, PNMLArc)
				If Not arcIsEmbeddableToInIsolation(src1, tgt1) Then Return False
				' Accepts the target arc in either orientation. Of returns Nothing for unmapped
				' end nodes, so this matches only after both pattern end nodes have been mapped.
				If Me.Of(src1.sourceNode) Is tgt1.sourceNode AndAlso Me.Of(src1.targetNode) Is tgt1.targetNode Then
					Return True
				ElseIf Me.Of(src1.sourceNode) Is tgt1.targetNode AndAlso Me.Of(src1.targetNode) Is tgt1.sourceNode Then
					Return True
				Else
					Return False
				End If
			Else
				' A pair that mixes a node with an arc, or uses other element kinds, is never
				' extensible.
				Return False
			End If
			Return True
		End Function
		Public Delegate Function ExtensibilityPredicate(ByVal e As PNMLEmbedding, ByVal src As PNMLNetElement, ByVal tgt As PNMLNetElement) As Boolean
	End Class
	Public MustInherit Class PNMLEmbeddingEnumerable
		Implements IPNMLEmbeddingEnumerable
		MustOverride Function GetEnumerator() As IPNMLEmbeddingEnumerator Implements IPNMLEmbeddingEnumerable.GetEnumerator

		''' <summary>
		''' Each GetEnumerator call returns the same wrapped instance, so a second enumeration
		''' continues from the shared position unless Reset is called.
		''' </summary>
		Private Class PNMLEmbeddingEnumerableFromEnumerator
			Inherits PNMLEmbeddingEnumerable
			Private _enumerator As IPNMLEmbeddingEnumerator
			Public Sub New(ByVal enumerator As IPNMLEmbeddingEnumerator)
				_enumerator = enumerator
			End Sub
			Public Overrides Function GetEnumerator() As IPNMLEmbeddingEnumerator
				Return _enumerator
			End Function
		End Class
		Private Class PNMLEmbeddingSelector
			Implements IPNMLEmbeddingEnumerator
			Dim _enumerator As IPNMLEmbeddingEnumerator
			Private _crit As PNMLEmbeddingPredicate

			Sub New(ByVal enumerator As IPNMLEmbeddingEnumerator, ByVal crit As PNMLEmbeddingPredicate)
				_enumerator = enumerator
				_crit = crit
			End Sub

			ReadOnly Property Current() As PNMLEmbedding Implements IPNMLEmbeddingEnumerator.Current
				Get
					Return _enumerator.Current
				End Get
			End Property

			''' <summary>
			''' Skips elements until the predicate accepts one; Current then reads that accepted
			''' element from the inner enumerator.
			''' </summary>
			Function MoveNext() As Boolean Implements IPNMLEmbeddingEnumerator.MoveNext
				Do While _enumerator.MoveNext()
					If _crit(Current) Then Return True
				Loop
				Return False
			End Function

			Sub Reset() Implements IPNMLEmbeddingEnumerator.Reset
				_enumerator.Reset()
			End Sub
		End Class
		Private Class PNMLEmbeddingMapper
			Implements IPNMLEmbeddingEnumerator
			Dim _enumerator As IPNMLEmbeddingEnumerator
			Private _modified As PNMLEmbeddingTransformer

			Sub New(ByVal enumerator As IPNMLEmbeddingEnumerator, ByVal modified As PNMLEmbeddingTransformer)
				_enumerator = enumerator
				_modified = modified
			End Sub

			''' <summary>
			''' The transformer runs on every read of Current, so reading it twice calls the
			''' transformer twice.
			''' </summary>
			ReadOnly Property Current() As PNMLEmbedding Implements IPNMLEmbeddingEnumerator.Current
				Get
					Dim c As PNMLEmbedding = _enumerator.Current
					Return _modified(c)
				End Get
			End Property

			Function MoveNext() As Boolean Implements IPNMLEmbeddingEnumerator.MoveNext
				Return _enumerator.MoveNext()
			End Function

			Sub Reset() Implements IPNMLEmbeddingEnumerator.Reset
				_enumerator.Reset()
			End Sub
		End Class
		Private Class PNMLEmbeddingTwoEnumerators
			Implements IPNMLEmbeddingEnumerator
			Private _first As IPNMLEmbeddingEnumerator
			Private _second As IPNMLEmbeddingEnumerator
			Private _current As IPNMLEmbeddingEnumerator

			Sub New(ByVal first As IPNMLEmbeddingEnumerator, ByVal second As IPNMLEmbeddingEnumerator)
				_first = first
				_second = second
				_current = _first
			End Sub

			ReadOnly Property Current() As PNMLEmbedding Implements IPNMLEmbeddingEnumerator.Current
				Get
					Return _current.Current
				End Get
			End Property

			''' <summary>
			''' When the first enumerator is exhausted, it switches once to the second and steps it
			''' at once, so no empty step appears between the two sequences. When both are
			''' exhausted, it returns False.
			''' </summary>
			Function MoveNext() As Boolean Implements IPNMLEmbeddingEnumerator.MoveNext
				If _current.MoveNext() Then
					Return True
				ElseIf _current Is _first Then
					_current = _second
					Return _current.MoveNext()
				Else
					Return False
				End If
			End Function

			Sub Reset() Implements IPNMLEmbeddingEnumerator.Reset
				_first.Reset()
				_second.Reset()
				_current = _first
			End Sub
		End Class

		''' <summary>
		''' The enumerator is taken here, so filtering happens lazily when the result is enumerated.
		''' </summary>
		Public Function Only(ByVal crit As PNMLEmbeddingPredicate) As PNMLEmbeddingEnumerable
			Return New PNMLEmbeddingEnumerableFromEnumerator(New PNMLEmbeddingSelector(GetEnumerator(), crit))
		End Function
		Public Function WithAll(ByVal modified As PNMLEmbeddingTransformer) As PNMLEmbeddingEnumerable
			Return New PNMLEmbeddingEnumerableFromEnumerator(New PNMLEmbeddingMapper(GetEnumerator(), modified))
		End Function
		Public Function AndThen(ByVal another As PNMLEmbeddingEnumerable) As PNMLEmbeddingEnumerable
			Return New PNMLEmbeddingEnumerableFromEnumerator(New PNMLEmbeddingTwoEnumerators(GetEnumerator(), another.GetEnumerator()))
		End Function
	End Class

	Public Class PNMLEmbeddings
		Inherits PNMLEmbeddingEnumerable
		Implements IPNMLEmbeddingsCountable
		''' <summary>
		''' Holds distinct embeddings in insertion order. PNMLEmbedding does not override Equals, so
		''' duplicate checks compare instances, and two separate maps with identical pairs are both
		''' kept.
		''' </summary>
		Private list As System.Collections.ArrayList
		Public Sub New()
			list = New System.Collections.ArrayList()
		End Sub
		Public Sub Add(ByVal value As PNMLEmbedding) Implements IPNMLEmbeddings.Add
			If (value IsNot Nothing) AndAlso Not Contains(value) Then list.Add(value)
		End Sub
		Public Sub Remove(ByVal value As PNMLEmbedding) Implements IPNMLEmbeddings.Remove
			If list.Contains(value) Then list.Remove(value)
		End Sub
		''' <summary>
		''' An empty list gives Nothing. Otherwise index = Floor(r × Count), so 3 items with r = 0.7
		''' give Floor(2.1) = 2; with NextDouble below 1 the index stays in 0..Count-1.
		''' </summary>
		Public Function Any(ByVal gen As IUniform01RandomGenerator) As PNMLEmbedding Implements IPNMLEmbeddings.Any
			Select Case list.Count
				Case 0
					Return Nothing
				Case 1
					Return list(0)
				Case Else
					Dim index As Integer = Convert.ToInt32(Math.Floor(gen.NextDouble * list.Count))
					Return list(index)
			End Select
		End Function
		Public Function Contains(ByVal value As PNMLEmbedding) As Boolean Implements IPNMLEmbeddings.Contains
			Return list.Contains(value)
		End Function
		Public Function IsEmpty() As Boolean Implements IPNMLEmbeddings.IsEmpty
			Return list.Count = 0
		End Function
		Public Function IsSingleton() As Boolean Implements IPNMLEmbeddings.IsSingleton
			Return list.Count = 1
		End Function
		Public Function Count() As Integer Implements IPNMLEmbeddingsCountable.Count
			Return list.Count
		End Function
		Public Sub AddRange(ByVal items As IPNMLEmbeddingEnumerable) Implements IPNMLEmbeddings.AddRange
			Dim elem As PNMLEmbedding
			Dim enumerator As IPNMLEmbeddingEnumerator = items.GetEnumerator
			Do While enumerator.MoveNext()
				elem = enumerator.Current
				Add(elem)
			Loop
		End Sub
		''' <summary>
		''' The copy is shallow: the new list holds the same embedding instances.
		''' </summary>
		Public Function Clone() As PNMLEmbeddings Implements IPNMLEmbeddings.Clone
			Dim result As New PNMLEmbeddings
			result.AddRange(Me)
			Return result
		End Function
		Public Sub Clear() Implements IPNMLEmbeddings.Clear
			list.Clear()
		End Sub

		Public Overrides Function GetEnumerator() As IPNMLEmbeddingEnumerator
			Return New PNMLEmbeddingEnumeratorFromNodes(Me)
		End Function
		''' <summary>
		''' Wraps the ArrayList's enumerator, so changing the collection while enumerating makes
		''' MoveNext throw InvalidOperationException.
		''' </summary>
		Private Class PNMLEmbeddingEnumeratorFromNodes
			Implements IPNMLEmbeddingEnumerator
			Protected uEnumerator As System.Collections.IEnumerator

			Public Sub New(ByVal nodes As PNMLEmbeddings)
				uEnumerator = nodes.list.GetEnumerator()
			End Sub

			Overridable Function MoveNext() As Boolean Implements IPNMLEmbeddingEnumerator.MoveNext
				Return uEnumerator.MoveNext()
			End Function

			Public Sub Reset() Implements IPNMLEmbeddingEnumerator.Reset
				uEnumerator.Reset()
			End Sub

			Public ReadOnly Property Current() As PNMLEmbedding Implements IPNMLEmbeddingEnumerator.Current
				Get
					Return DirectCast(uEnumerator.Current, PNMLEmbedding)
				End Get
			End Property
		End Class
	End Class

End Namespace
