' Enumerates every way a pattern of net elements can be mapped into a set of target nodes and
' their connecting arcs. All starts from one empty embedding. For each pattern element in turn, it
' replaces the set with every valid one-pair extension of its members, so maps that cannot take
' the element are dropped. The result holds only maps that cover the whole pattern, and its size
' can grow multiplicatively. For example, two pattern nodes over three range nodes, with every
' pair accepted, give 6 injective maps or 9 otherwise.
Imports PNML
Imports PNML.Collections
Imports PNMLUtilities
Namespace PNMLModifiers.Collections
	Public Class PNMLValidEmbeddings
		Implements IPNMLEmbeddingEnumerable

		Dim _range As IPNMLNodeEnumerable
		Dim _embeddings As New PNMLEmbeddings
		Private Sub New(ByVal range As IPNMLNodeEnumerable)
			_range = range
		End Sub
		''' <summary>
		''' Holds no embeddings at all, not even the empty one, so extending it yields nothing.
		''' </summary>
		Public Shared Function None(ByVal range As IPNMLNodeEnumerable) As PNMLValidEmbeddings
			Return New PNMLValidEmbeddings(range)
		End Function

		Private Function ExtendedWith(ByVal src As PNMLNetElement) As PNMLValidEmbeddings
			Dim result As New PNMLValidEmbeddings(_range)
			Dim e As PNMLEmbedding
			Dim eEnumerator As IPNMLEmbeddingEnumerator = _embeddings.GetEnumerator
			Dim tgt As PNMLNode
			Dim tEnumerator As IPNMLNodeEnumerator
			Dim conArcs As IPNMLTransPlaceArcEnumerable

			Do While eEnumerator.MoveNext
				e = eEnumerator.Current
				If TypeOf src Is PNMLNode Then
					tEnumerator = _range.GetEnumerator
					Do While tEnumerator.MoveNext()
						tgt = tEnumerator.Current
						If e.IsExtensibleTo(src, tgt) Then result._embeddings.Add(New PNMLEmbedding(e, src, tgt))
					Loop
				ElseIf TypeOf src Is PNMLArc Then
					tEnumerator = _range.GetEnumerator
					Do While tEnumerator.MoveNext()
						tgt = tEnumerator.Current
						conArcs = tgt.ConnectingArcs
						Dim tgtArc As PNMLArc
						Dim arcEnum As IPNMLTransPlaceArcEnumerator
						arcEnum = conArcs.GetEnumerator
						'naive undirected  focus.
						Do While arcEnum.MoveNext
							tgtArc = arcEnum.Current
							If e.IsExtensibleTo(src, tgtArc) Then result._embeddings.Add(New PNMLEmbedding(e, src, tgtArc))
						Loop
					Loop
				End If
			Loop
			' A source element that is neither a node nor an arc produces no extensions and leaves
			' the result empty.
			Return result
		End Function
		Public Shared Function All(ByVal pattern As IPNMLNetElementEnumerable, ByVal range As IPNMLNodeEnumerable, ByVal injectiveOnly As Boolean) As PNMLValidEmbeddings
			'One way of doing it is just to extend the empty one for each element of the the pattern.
			'That leads to a complete list of all possibilities, for a very naive algorithm.
			'Could be filtered by candidates for each pattern element.
			Dim result As New PNMLValidEmbeddings(range)
			' With an empty pattern the result is this single empty embedding, so Count is 1.
			result._embeddings.Add(New PNMLEmbedding(injectiveOnly))

			Dim src As PNMLNetElement
			Dim srcEnumerator As IPNMLNetElementEnumerator = pattern.GetEnumerator()
			Do While srcEnumerator.MoveNext()
				src = srcEnumerator.Current
				result = result.ExtendedWith(src)
			Loop
			Return result
		End Function

		Public ReadOnly Property Count() As Integer
			Get
				Return _embeddings.Count
			End Get
		End Property
		Public Function Any(ByVal gen As IUniform01RandomGenerator) As PNMLEmbedding
			Return _embeddings.Any(gen)
		End Function

		Public Function GetEnumerator() As IPNMLEmbeddingEnumerator Implements IPNMLEmbeddingEnumerable.GetEnumerator
			Return _embeddings.GetEnumerator
		End Function
	End Class
End Namespace
