' Keeps modifiers in two kinds of collection. A weighted set maps each modifier to a positive
' weight and draws one with probability proportional to its weight; a duplicate-free list picks
' one uniformly. The enumerable base class gives lazy filter, map and concatenation views, each
' wrapping a single enumerator taken when the view is built. The weighted set walks its Hashtable
' once to total the weights and again to draw, so both walks see the same entry order while the
' table is unchanged.
Imports PNML
Imports PNML.Collections
Imports PNMLProperties
Imports PNMLUtilities
Namespace PNMLModifiers.Collections
	Public NotInheritable Class PNMLIModifierWeightedSet
		Implements IPNMLIModifierWeightedSet
		''' <summary>
		''' Maps each modifier to its weight, stored as a boxed Double; only positive weights are
		''' kept.
		''' </summary>
		Private _weights As Hashtable
		Sub New()
			_weights = New Hashtable
		End Sub

		Public Function IsEmpty() As Boolean Implements IPNMLIModifierWeightedSetReadOnly.IsEmpty
			Return _weights.Count = 0
		End Function

		''' <summary>
		''' Replaces the table rather than emptying it, so an enumerator taken earlier keeps walking
		''' the old entries.
		''' </summary>
		Public Sub Clear() Implements IPNMLIModifierWeightedSet.Clear
			_weights = New Hashtable
		End Sub

		''' <summary>
		''' Absent elements weigh 0. The Catch covers a Nothing element, for which
		''' Hashtable.ContainsKey throws ArgumentNullException, and also gives 0.
		''' </summary>
		Public Function Weight(ByVal elem As IPNMLModifier) As Double Implements IPNMLIModifierWeightedSetReadOnly.Weight
			Try
				If _weights.ContainsKey(elem) Then
					Return DirectCast(_weights(elem), Double)
				Else
					Return 0.0
				End If
			Catch
				Return 0.0
			End Try
		End Function

		''' <summary>
		''' Remove on a missing key does nothing in Hashtable. A weight of 0 or less removes the
		''' element entirely, so IsEmpty and enumeration see only positive weights.
		''' </summary>
		Public Sub SetWeight(ByVal elem As IPNMLModifier, ByVal n As Double) Implements IPNMLIModifierWeightedSet.SetWeight
			Try
				Call _weights.Remove(elem)
			Catch x As Exception
			End Try
			If n > 0 Then
				_weights.Add(elem, n)
			End If
		End Sub
		''' <summary>
		''' Recomputed by a full walk on each read; weights 1 and 3 give 4.
		''' </summary>
		ReadOnly Property TotalWeight() As Double Implements IPNMLIModifierWeightedSetReadOnly.TotalWeight
			Get
				Dim total As Double = 0.0
				Dim elem As IPNMLModifier
				Dim enumerator As IPNMLIModifierEnumerator = GetEnumerator
				Do While enumerator.MoveNext()
					elem = enumerator.Current
					total += Weight(elem)
				Loop
				Return total
			End Get
		End Property
		''' <summary>
		''' Weighted draw. Example: weights A=1 and B=3 in that enumeration order with r = 0.5 give
		''' threshold 2. After A the partial sum is 1, after B it is 4 ≥ 2, so B is chosen. Order follows
		''' the Hashtable, not insertion order. An empty set gives Nothing.
		''' </summary>
		Function Any(ByVal gen As IUniform01RandomGenerator) As IPNMLModifier Implements IPNMLIModifierWeightedSetReadOnly.Any
			' TotalWeight is read once, before the loop. With r = 0 the threshold is 0, so the
			' first enumerated element is returned.
			Dim threshold As Double = gen.NextDouble * TotalWeight
			Dim [partial] As Double = 0.0
			Dim elem As IPNMLModifier
			Dim enumerator As IPNMLIModifierEnumerator = GetEnumerator
			Do While enumerator.MoveNext()
				elem = enumerator.Current
				[partial] += Weight(elem)
				If [partial] >= threshold Then Return elem
			Loop
			Return Nothing
		End Function

		''' <summary>
		''' Adds weights element by element: this set's A=1 merged with A=2, B=3 gives A=3, B=3.
		''' Elements found only in this set keep their weight.
		''' </summary>
		Public Sub AddWeightedSet(ByVal weightedSet As IPNMLIModifierWeightedSetReadOnly) Implements IPNMLIModifierWeightedSet.AddWeightedSet
			Dim c As IPNMLModifier
			Dim enumerator As IPNMLIModifierEnumerator = weightedSet.GetEnumerator
			Do While enumerator.MoveNext
				c = enumerator.Current
				SetWeight(c, Weight(c) + weightedSet.Weight(c))
			Loop
		End Sub
		Public Function GetEnumerator() As IPNMLIModifierEnumerator Implements IPNMLIModifierEnumerable.GetEnumerator
			Return New IPNMLModifierEnumerator(Me)
		End Function

		''' <summary>
		''' Yields the Hashtable keys only; callers read the weight through Weight.
		''' </summary>
		Private Class IPNMLModifierEnumerator
			Implements IPNMLIModifierEnumerator
			Protected _uEnumerator As IEnumerator
			Public Sub New(ByVal weightedSet As PNMLIModifierWeightedSet)
				_uEnumerator = weightedSet._weights.GetEnumerator()
			End Sub

			Overridable Function MoveNext() As Boolean Implements IPNMLIModifierEnumerator.MoveNext
				Return _uEnumerator.MoveNext()
			End Function

			Public Sub Reset() Implements IPNMLIModifierEnumerator.Reset
				_uEnumerator.Reset()
			End Sub

			Public ReadOnly Property Current() As IPNMLModifier Implements IPNMLIModifierEnumerator.Current
				Get
					Dim entry As DictionaryEntry = CType(_uEnumerator.Current, DictionaryEntry)
					Return DirectCast(entry.Key, IPNMLModifier)
				End Get

			End Property
		End Class


	End Class
	Public MustInherit Class IPNMLModifierEnumerable
		Implements IPNMLIModifierEnumerable
		MustOverride Function GetEnumerator() As IPNMLIModifierEnumerator Implements IPNMLIModifierEnumerable.GetEnumerator

		''' <summary>
		''' Returns the same wrapped enumerator on every GetEnumerator call, so views built from it
		''' share one position and need Reset to be walked again.
		''' </summary>
		Private Class IPNMLModifierEnumerableFromEnumerator
			Inherits IPNMLModifierEnumerable
			Private _enumerator As IPNMLIModifierEnumerator
			Public Sub New(ByVal enumerator As IPNMLIModifierEnumerator)
				_enumerator = enumerator
			End Sub
			Public Overrides Function GetEnumerator() As IPNMLIModifierEnumerator
				Return _enumerator
			End Function
		End Class
		Private Class PNMLIModifierselector
			Implements IPNMLIModifierEnumerator
			Dim _enumerator As IPNMLIModifierEnumerator
			Private _crit As IPNMLModifierPredicate

			Sub New(ByVal enumerator As IPNMLIModifierEnumerator, ByVal crit As IPNMLModifierPredicate)
				_enumerator = enumerator
				_crit = crit
			End Sub

			ReadOnly Property Current() As IPNMLModifier Implements IPNMLIModifierEnumerator.Current
				Get
					Return _enumerator.Current
				End Get
			End Property

			''' <summary>
			''' Advances until the predicate accepts an element and returns False when the inner
			''' sequence runs out.
			''' </summary>
			Function MoveNext() As Boolean Implements IPNMLIModifierEnumerator.MoveNext
				Do While _enumerator.MoveNext()
					If _crit(Current) Then Return True
				Loop
				Return False
			End Function

			Sub Reset() Implements IPNMLIModifierEnumerator.Reset
				_enumerator.Reset()
			End Sub
		End Class
		Private Class IPNMLModifierMapper
			Implements IPNMLIModifierEnumerator
			Dim _enumerator As IPNMLIModifierEnumerator
			Private _modified As IPNMLModifierTransformer

			Sub New(ByVal enumerator As IPNMLIModifierEnumerator, ByVal modified As IPNMLModifierTransformer)
				_enumerator = enumerator
				_modified = modified
			End Sub

			''' <summary>
			''' Calls the transformer anew on each read of Current.
			''' </summary>
			ReadOnly Property Current() As IPNMLModifier Implements IPNMLIModifierEnumerator.Current
				Get
					Dim c As IPNMLModifier = _enumerator.Current
					Return _modified(c)
				End Get
			End Property

			Function MoveNext() As Boolean Implements IPNMLIModifierEnumerator.MoveNext
				Return _enumerator.MoveNext()
			End Function

			Sub Reset() Implements IPNMLIModifierEnumerator.Reset
				_enumerator.Reset()
			End Sub
		End Class
		Private Class IPNMLModifierTwoEnumerators
			Implements IPNMLIModifierEnumerator
			Private _first As IPNMLIModifierEnumerator
			Private _second As IPNMLIModifierEnumerator
			Private _current As IPNMLIModifierEnumerator

			Sub New(ByVal first As IPNMLIModifierEnumerator, ByVal second As IPNMLIModifierEnumerator)
				_first = first
				_second = second
				_current = _first
			End Sub

			ReadOnly Property Current() As IPNMLModifier Implements IPNMLIModifierEnumerator.Current
				Get
					Return _current.Current
				End Get
			End Property

			''' <summary>
			''' Moves to the second enumerator once, when the first is exhausted, and steps it at
			''' once. Reset rewinds both and returns to the first.
			''' </summary>
			Function MoveNext() As Boolean Implements IPNMLIModifierEnumerator.MoveNext
				If _current.MoveNext() Then
					Return True
				ElseIf _current Is _first Then
					_current = _second
					Return _current.MoveNext()
				Else
					Return False
				End If
			End Function

			Sub Reset() Implements IPNMLIModifierEnumerator.Reset
				_first.Reset()
				_second.Reset()
				_current = _first
			End Sub
		End Class

		''' <summary>
		''' Takes the enumerator now, and selection happens lazily during enumeration.
		''' </summary>
		Public Function Only(ByVal crit As IPNMLModifierPredicate) As IPNMLModifierEnumerable
			Return New IPNMLModifierEnumerableFromEnumerator(New PNMLIModifierselector(GetEnumerator(), crit))
		End Function
		Public Function WithAll(ByVal modified As IPNMLModifierTransformer) As IPNMLModifierEnumerable
			Return New IPNMLModifierEnumerableFromEnumerator(New IPNMLModifierMapper(GetEnumerator(), modified))
		End Function
		''' <summary>
		''' Elements of this sequence come first, then those of another; both enumerators are taken
		''' when this is called.
		''' </summary>
		Public Function AndThen(ByVal another As IPNMLModifierEnumerable) As IPNMLModifierEnumerable
			Return New IPNMLModifierEnumerableFromEnumerator(New IPNMLModifierTwoEnumerators(GetEnumerator(), another.GetEnumerator()))
		End Function
	End Class


	Public Class PNMLIModifiers
		Inherits IPNMLModifierEnumerable
		Implements IPNMLIModifiersCountable
		''' <summary>
		''' Holds distinct modifiers in insertion order. Duplicates are detected by
		''' ArrayList.Contains, which uses each modifier's Equals.
		''' </summary>
		Private list As System.Collections.ArrayList
		Public Sub New()
			list = New System.Collections.ArrayList()
		End Sub
		''' <summary>
		''' Nothing and elements already present are ignored.
		''' </summary>
		Public Sub Add(ByVal value As IPNMLModifier) Implements IPNMLIModifiers.Add
			If (value IsNot Nothing) AndAlso Not Contains(value) Then list.Add(value)
		End Sub
		Public Sub Remove(ByVal value As IPNMLModifier) Implements IPNMLIModifiers.Remove
			If list.Contains(value) Then list.Remove(value)
		End Sub
		''' <summary>
		''' Picks uniformly with index = Floor(r × Count), so 4 items with r = 0.5 give index 2.
		''' </summary>
		Public Function Any(ByVal gen As IUniform01RandomGenerator) As IPNMLModifier Implements IPNMLIModifiers.Any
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
		Public Function Contains(ByVal value As IPNMLModifier) As Boolean Implements IPNMLIModifiers.Contains
			Return list.Contains(value)
		End Function
		Public Function IsEmpty() As Boolean Implements IPNMLIModifiers.IsEmpty
			Return list.Count = 0
		End Function
		Public Function IsSingleton() As Boolean Implements IPNMLIModifiers.IsSingleton
			Return list.Count = 1
		End Function
		Public Function Count() As Integer Implements IPNMLIModifiersCountable.Count
			Return list.Count
		End Function
		Public Sub AddRange(ByVal items As IPNMLIModifierEnumerable) Implements IPNMLIModifiers.AddRange
			Dim elem As IPNMLModifier
			Dim enumerator As IPNMLIModifierEnumerator = items.GetEnumerator
			Do While enumerator.MoveNext()
				elem = enumerator.Current
				Add(elem)
			Loop
		End Sub
		''' <summary>
		''' The copy is shallow: it holds the same modifier instances.
		''' </summary>
		Public Function Clone() As PNMLIModifiers Implements IPNMLIModifiers.Clone
			Dim result As New PNMLIModifiers
			result.AddRange(Me)
			Return result
		End Function
		Public Sub Clear() Implements IPNMLIModifiers.Clear
			list.Clear()
		End Sub

		Public Overrides Function GetEnumerator() As IPNMLIModifierEnumerator
			Return New IPNMLModifierEnumeratorFromNodes(Me)
		End Function
		''' <summary>
		''' Because this wraps an ArrayList enumerator, changing the list during enumeration makes
		''' MoveNext throw InvalidOperationException.
		''' </summary>
		Private Class IPNMLModifierEnumeratorFromNodes
			Implements IPNMLIModifierEnumerator
			Protected uEnumerator As System.Collections.IEnumerator

			Public Sub New(ByVal nodes As PNMLIModifiers)
				uEnumerator = nodes.list.GetEnumerator()
			End Sub

			Overridable Function MoveNext() As Boolean Implements IPNMLIModifierEnumerator.MoveNext
				Return uEnumerator.MoveNext()
			End Function

			Public Sub Reset() Implements IPNMLIModifierEnumerator.Reset
				uEnumerator.Reset()
			End Sub

			Public ReadOnly Property Current() As IPNMLModifier Implements IPNMLIModifierEnumerator.Current
				Get
					Return DirectCast(uEnumerator.Current, IPNMLModifier)
				End Get
			End Property
		End Class

	End Class

End Namespace
