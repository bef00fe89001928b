Imports PNMLUtilities

Namespace PNML.Collections
  Public Delegate Function PNMLNetElementPredicate(ByVal e As PNMLNetElement) As Boolean
  Public Delegate Function PNMLNodeComparator(ByVal n1 As PNMLNode, ByVal n2 As PNMLNode) As Integer

  Public Interface IPNMLEnumerator(Of T)
    Function MoveNext() As Boolean
    ReadOnly Property Current As T
    Sub Reset()
  End Interface

  Public Interface IPNMLEnumerable(Of T)
    Function GetEnumerator() As IPNMLEnumerator(Of T)
  End Interface

  ''' <summary>
  ''' What every collection of the core answers; the enumeration comes from the typed interfaces.
  ''' </summary>
  Public Interface IPNMLCollectionRO(Of T)
    Function Contains(ByVal e As T) As Boolean
    Function IsEmpty() As Boolean
    Function IsSingleton() As Boolean
    Function Count() As Integer
    ReadOnly Property One As T
    Function Any(ByVal gen As IUniform01RandomGenerator) As T
  End Interface

  Public Interface IPNMLNetElementEnumerator : Inherits IPNMLEnumerator(Of PNMLNetElement) : End Interface
  Public Interface IPNMLNodeEnumerator : Inherits IPNMLEnumerator(Of PNMLNode) : End Interface
  Public Interface IPNMLTransPlaceArcEnumerator : Inherits IPNMLEnumerator(Of PNMLTransPlaceArc) : End Interface

  Public Interface IPNMLNetElementEnumerable
    Function GetEnumerator() As IPNMLNetElementEnumerator
  End Interface
  Public Interface IPNMLNodeEnumerable
    Function GetEnumerator() As IPNMLNodeEnumerator
  End Interface
  Public Interface IPNMLTransPlaceArcEnumerable
    Function GetEnumerator() As IPNMLTransPlaceArcEnumerator
  End Interface
  Public Interface IPNMLNetEnumerable : Inherits IPNMLEnumerable(Of PNMLNet) : End Interface

  Public Interface IPNMLNetElementsRO : Inherits IPNMLNetElementEnumerable, IPNMLCollectionRO(Of PNMLNetElement) : End Interface
  Public Interface IPNMLNodesCountableRO : Inherits IPNMLNodeEnumerable, IPNMLCollectionRO(Of PNMLNode) : End Interface
  Public Interface IPNMLPlacesRO : Inherits IPNMLEnumerable(Of PNMLPlace), IPNMLCollectionRO(Of PNMLPlace) : End Interface
  Public Interface IPNMLTransPlaceArcsRO : Inherits IPNMLTransPlaceArcEnumerable, IPNMLCollectionRO(Of PNMLTransPlaceArc) : End Interface
  Public Interface IPNMLTransitionsRO
    Inherits IPNMLEnumerable(Of PNMLTransition), IPNMLCollectionRO(Of PNMLTransition)
    Function Clone() As PNMLTransitionSequence
  End Interface
  Public Interface IPNMLTransitionsCountableRO : Inherits IPNMLTransitionsRO : End Interface

  ''' <summary>
  ''' Walks a copy of the items taken when enumeration starts, so the collection may change
  ''' meanwhile.
  ''' </summary>
  Public Class PNMLEnumerator(Of T)
    Implements IPNMLEnumerator(Of T)

    Private ReadOnly _items As T()
    Private _index As Integer = -1

    Public Sub New(ByVal items As T())
      _items = items
    End Sub

    ''' <summary>
    ''' MoveNext keeps raising the index on every call, so after the last item it returns False and
    ''' goes on returning False until Reset.
    ''' </summary>
    Public Function MoveNext() As Boolean Implements IPNMLEnumerator(Of T).MoveNext
      _index += 1
      Return _index < _items.Length
    End Function

    Public ReadOnly Property Current As T Implements IPNMLEnumerator(Of T).Current
      Get
        ' Current reads the snapshot at the present index, so it is only valid after MoveNext has
        ' returned True; before the first MoveNext the index is -1.
        Return _items(_index)
      End Get
    End Property

    Public Sub Reset() Implements IPNMLEnumerator(Of T).Reset
      ' Reset only rewinds; it walks the same snapshot again, so changes made to the collection
      ' since enumeration began are still not seen.
      _index = -1
    End Sub
  End Class

  ''' <summary>
  ''' The typed enumerators exist so that each typed enumerable interface can return its own
  ''' enumerator type while sharing the snapshot logic of the generic base.
  ''' </summary>
  Public Class PNMLNetElementEnumerator
    Inherits PNMLEnumerator(Of PNMLNetElement)
    Implements IPNMLNetElementEnumerator
    Public Sub New(ByVal items As PNMLNetElement())
      MyBase.New(items)
    End Sub
  End Class

  Public Class PNMLNodeEnumerator
    Inherits PNMLEnumerator(Of PNMLNode)
    Implements IPNMLNodeEnumerator
    Public Sub New(ByVal items As PNMLNode())
      MyBase.New(items)
    End Sub
  End Class

  Public Class PNMLTransPlaceArcEnumerator
    Inherits PNMLEnumerator(Of PNMLTransPlaceArc)
    Implements IPNMLTransPlaceArcEnumerator
    Public Sub New(ByVal items As PNMLTransPlaceArc())
      MyBase.New(items)
    End Sub
  End Class

  ''' <summary>
  ''' An ordered set: adding an element it holds, or Nothing, and removing one it lacks do nothing.
  ''' </summary>
  Public Class PNMLSequence(Of T As Class)
    Implements IPNMLEnumerable(Of T), IPNMLCollectionRO(Of T), IEnumerable(Of T)

    ''' <summary>
    ''' The list keeps insertion order and the set gives fast membership tests; every mutator
    ''' changes both together, so they always hold the same elements.
    ''' </summary>
    Private ReadOnly _items As New List(Of T)
    Private ReadOnly _set As New HashSet(Of T)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Goes through Add, so duplicates and Nothing in items are dropped and each element keeps the
    ''' position of its first occurrence.
    ''' </summary>
    Public Sub New(ByVal items As IEnumerable(Of T))
      For Each e As T In items
        Add(e)
      Next
    End Sub

    Public Overridable Sub Add(ByVal e As T)
      ' HashSet.Add returns False for an element already held, which is what stops a duplicate
      ' from reaching the list.
      If e Is Nothing OrElse Not _set.Add(e) Then Return
      _items.Add(e)
    End Sub

    Public Overridable Sub Remove(ByVal e As T)
      ' Removing from the list is a linear search, but it is skipped entirely when the set shows
      ' the element is absent.
      If e Is Nothing OrElse Not _set.Remove(e) Then Return
      _items.Remove(e)
    End Sub

    Public Overridable Sub Clear()
      _items.Clear()
      _set.Clear()
    End Sub

    Public Function Contains(ByVal e As T) As Boolean Implements IPNMLCollectionRO(Of T).Contains
      ' Nothing is never added, so asking about Nothing gives False without consulting the set.
      Return e IsNot Nothing AndAlso _set.Contains(e)
    End Function

    Public Function IsEmpty() As Boolean Implements IPNMLCollectionRO(Of T).IsEmpty
      Return _items.Count = 0
    End Function

    Public Function IsSingleton() As Boolean Implements IPNMLCollectionRO(Of T).IsSingleton
      Return _items.Count = 1
    End Function

    Public Function Count() As Integer Implements IPNMLCollectionRO(Of T).Count
      Return _items.Count
    End Function

    ''' <summary>The first element, or Nothing.</summary>
    Public ReadOnly Property One As T Implements IPNMLCollectionRO(Of T).One
      Get
        If _items.Count = 0 Then Return Nothing
        Return _items(0)
      End Get
    End Property

    ''' <summary>An element drawn uniformly with gen, or Nothing when empty.</summary>
    Public Function Any(ByVal gen As IUniform01RandomGenerator) As T Implements IPNMLCollectionRO(Of T).Any
      If _items.Count = 0 Then Return Nothing
      ' The random double in [0,1) is scaled to an index: with 4 items and 0.6, Floor(2.4) gives
      ' index 2; Math.Min clamps a value reaching the count (4 for 1.0) to the last index 3.
      Return _items(Math.Min(_items.Count - 1, CInt(Math.Floor(gen.NextDouble() * _items.Count))))
    End Function

    Public Function ToArray() As T()
      ' Returns a new array, so callers and enumerators can change it or hold it without touching
      ' the collection.
      Return _items.ToArray()
    End Function

    Public Function GetEnumerator() As IPNMLEnumerator(Of T) Implements IPNMLEnumerable(Of T).GetEnumerator
      ' Enumerating a snapshot lets a loop add or remove elements of this same collection while it
      ' runs.
      Return New PNMLEnumerator(Of T)(ToArray())
    End Function

    ''' <summary>
    ''' The standard IEnumerable implementations make LINQ operators such as Max and All usable on
    ''' these collections; they also enumerate a snapshot array.
    ''' </summary>
    Private Function getEnumeratorOfT() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
      Return CType(ToArray(), IEnumerable(Of T)).GetEnumerator()
    End Function

    Private Function getEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
      Return ToArray().GetEnumerator()
    End Function
  End Class

  Friend Module Filling
    ''' <summary>A new collection of type C holding items.</summary>
    Friend Function Filled(Of T As Class, C As {PNMLSequence(Of T), New})(ByVal items As IEnumerable(Of T)) As C
      ' The New constraint lets the caller choose the concrete collection type while reusing Add's
      ' duplicate and Nothing filtering.
      Dim result As New C
      For Each e As T In items
        result.Add(e)
      Next
      Return result
    End Function
  End Module

  Public Class PNMLNetElements
    Inherits PNMLSequence(Of PNMLNetElement)
    Implements IPNMLNetElementsRO

    Public Sub New()
    End Sub

    Public Sub New(ByVal items As IEnumerable(Of PNMLNetElement))
      MyBase.New(items)
    End Sub

    ''' <summary>
    ''' Each element goes through Add, so elements already present keep their place and are not
    ''' repeated.
    ''' </summary>
    Public Overridable Sub AddRange(ByVal items As IPNMLNetElementEnumerable)
      For Each e As PNMLNetElement In items
        Add(e)
      Next
    End Sub

    ''' <summary>
    ''' Shadows hides the generic GetEnumerator so that enumerating through this type yields the
    ''' typed net-element enumerator.
    ''' </summary>
    Public Shadows Function GetEnumerator() As IPNMLNetElementEnumerator Implements IPNMLNetElementEnumerable.GetEnumerator
      Return New PNMLNetElementEnumerator(ToArray())
    End Function
  End Class

  Public Class PNMLNodes
    Inherits PNMLSequence(Of PNMLNode)
    Implements IPNMLNodesCountableRO

    Public Sub New()
    End Sub

    Public Sub New(ByVal items As IEnumerable(Of PNMLNode))
      MyBase.New(items)
    End Sub

    Public Function Clone() As PNMLNodes
      ' The new collection holds the same node objects in the same order; only the collection is
      ' new.
      Return New PNMLNodes(Me)
    End Function

    Public Shadows Function GetEnumerator() As IPNMLNodeEnumerator Implements IPNMLNodeEnumerable.GetEnumerator
      Return New PNMLNodeEnumerator(ToArray())
    End Function
  End Class

  Public Class PNMLPlaces
    Inherits PNMLSequence(Of PNMLPlace)
    Implements IPNMLPlacesRO
  End Class

  Public Class PNMLTransitionSequence
    Inherits PNMLSequence(Of PNMLTransition)
    Implements IPNMLTransitionsCountableRO

    Public Function Clone() As PNMLTransitionSequence Implements IPNMLTransitionsRO.Clone
      ' Returns a PNMLTransitions, the subclass, through the base type the interface requires.
      Return Filled(Of PNMLTransition, PNMLTransitions)(ToArray())
    End Function
  End Class

  Public Class PNMLTransitions
    Inherits PNMLTransitionSequence
  End Class

  Public Class PNMLArcSequence
    Inherits PNMLSequence(Of PNMLArc)

    Public Function Clone() As PNMLArcSequence
      ' Like the other clones, a new sequence of the same arcs in the same order.
      Return Filled(Of PNMLArc, PNMLArcSequence)(ToArray())
    End Function
  End Class

  Public Class PNMLTransPlaceArcs
    Inherits PNMLSequence(Of PNMLTransPlaceArc)
    Implements IPNMLTransPlaceArcsRO

    Public Shadows Function GetEnumerator() As IPNMLTransPlaceArcEnumerator Implements IPNMLTransPlaceArcEnumerable.GetEnumerator
      ' Shadows the generic enumerator with the typed one required by
      ' IPNMLTransPlaceArcEnumerable.
      Return New PNMLTransPlaceArcEnumerator(ToArray())
    End Function
  End Class

  Public Class PNMLPages
    Inherits PNMLSequence(Of PNMLPage)
  End Class

  Public Class PNMLNets
    Inherits PNMLSequence(Of PNMLNet)
    Implements IPNMLNetEnumerable
  End Class

  Public Class PNMLReferencePlaces
    Inherits PNMLSequence(Of PNMLReferencePlace)
  End Class

  Public Interface IPNMLNetElementBijection
    ReadOnly Property [Of](ByVal e As PNMLNetElement) As PNMLNetElement
    ReadOnly Property Domain As IPNMLNetElementsRO
  End Interface

  ''' <summary>
  ''' Maps elements to their images; an unmapped element gives Nothing, and setting an image
  ''' replaces the old one.
  ''' </summary>
  Public Class PNMLNetElementBijection
    Implements IPNMLNetElementBijection

    ''' <summary>
    ''' _images holds the mapping and _domain records the mapped elements in the order they were
    ''' first set, since a Dictionary gives no order guarantee.
    ''' </summary>
    Private ReadOnly _images As New Dictionary(Of PNMLNetElement, PNMLNetElement)
    Private ReadOnly _domain As New PNMLNetElements

    Public Property [Of](ByVal e As PNMLNetElement) As PNMLNetElement
      Get
        Dim image As PNMLNetElement = Nothing
        ' TryGetValue leaves image as Nothing when e is unmapped, so unmapped and Nothing-mapped
        ' elements read the same.
        If e IsNot Nothing Then _images.TryGetValue(e, image)
        Return image
      End Get
      Set(ByVal image As PNMLNetElement)
        SetOf(e, image)
      End Set
    End Property

    ''' <summary>
    ''' The interface's Of is implemented privately as read-only, so code holding only the interface
    ''' cannot change the mapping.
    ''' </summary>
    Private ReadOnly Property imageOf(ByVal e As PNMLNetElement) As PNMLNetElement Implements IPNMLNetElementBijection.Of
      Get
        Return [Of](e)
      End Get
    End Property

    Public Sub SetOf(ByVal e As PNMLNetElement, ByVal image As PNMLNetElement)
      ' A Nothing key is ignored, since a Dictionary cannot hold one.
      If e Is Nothing Then Return
      ' Setting an existing element replaces its image; the domain Add below then does nothing, so
      ' the element keeps its first position.
      _images(e) = image
      _domain.Add(e)
    End Sub

    ''' <summary>A copy of the mapped elements, in the order they were first mapped.</summary>
    Public ReadOnly Property Domain As IPNMLNetElementsRO Implements IPNMLNetElementBijection.Domain
      Get
        ' A fresh collection, so callers cannot change the recorded domain.
        Return New PNMLNetElements(_domain)
      End Get
    End Property
  End Class

  Public Class PNMLNodeSorter
    Private ReadOnly _comparator As PNMLNodeComparator

    Public Sub New(ByVal cmp As PNMLNodeComparator)
      _comparator = cmp
    End Sub

    ''' <summary>A new collection of the nodes in ascending order; equal nodes keep their order.</summary>
    Public Function Sorted(ByVal nodes As IPNMLNodeEnumerable) As IPNMLNodesCountableRO
      ' The nodes are first copied out so they can be sorted by a List, whose Sort is not stable.
      Dim list As New List(Of PNMLNode)
      For Each n As PNMLNode In nodes
        list.Add(n)
      Next
      ' Each node is paired with its original index to serve as a tie-breaker.
      Dim ordered = list.Select(Function(n, i) New KeyValuePair(Of PNMLNode, Integer)(n, i)).ToList()
      ordered.Sort(Function(a, b)
                     Dim c As Integer = _comparator(a.Key, b.Key)
                     ' On equal comparison the original indexes decide: if nodes at positions 0
                     ' and 1 compare equal, the one from 0 stays first.
                     If c = 0 Then Return a.Value.CompareTo(b.Value)
                     Return c
                   End Function)
      Return New PNMLNodes(ordered.Select(Function(kv) kv.Key))
    End Function
  End Class

  ''' <summary>
  ''' Support points of an arc, numbered from 1.
  ''' </summary>
  Public Class Points
    ''' <summary>
    ''' Point is a structure, so the list holds copies; changing a point read from here has no
    ''' effect until it is written back through the indexer.
    ''' </summary>
    Private ReadOnly _points As New List(Of Point)

    Default Public Property Item(ByVal i As Integer) As Point
      Get
        ' Index 1 is the first point, so the valid range is 1 to Count; 0 or Count+1 throws.
        Return _points(i - 1)
      End Get
      Set(ByVal value As Point)
        _points(i - 1) = value
      End Set
    End Property

    Public Function Count() As Integer
      Return _points.Count
    End Function

    Public Sub Add(ByVal p As Point)
      _points.Add(p)
    End Sub

    Public Sub AddRange(ByVal pts As Points)
      ' Copying to an array first keeps the added points independent of pts even if pts is this
      ' same instance.
      _points.AddRange(pts._points.ToArray())
    End Sub

    Public Sub Clear()
      _points.Clear()
    End Sub

    Public Function Clone() As Points
      Dim result As New Points
      result.AddRange(Me)
      Return result
    End Function

    ''' <summary>p becomes point i.</summary>
    Public Sub Insert(ByVal i As Integer, ByVal p As Point)
      ' Insert(1, p) puts p first and Insert(Count + 1, p) appends it.
      _points.Insert(i - 1, p)
    End Sub

    Public Sub RemoveAt(ByVal i As Integer)
      _points.RemoveAt(i - 1)
    End Sub

    Public Function GetEnumerator() As IPNMLEnumerator(Of Point)
      ' Points is not IEnumerable, but For Each still works on it because GetEnumerator returns an
      ' object with MoveNext and Current; it walks a snapshot of the points.
      Return New PNMLEnumerator(Of Point)(_points.ToArray())
    End Function
  End Class
End Namespace
