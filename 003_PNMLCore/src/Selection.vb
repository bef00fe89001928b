Imports PNML.Collections

Namespace PNML
  ''' <summary>
  ''' A set of elements of a net, with views of it by kind and place. Every view and every
  ''' derived selection is a new collection.
  ''' </summary>
  Public Interface IPNMLSelectionRO
    Inherits IPNMLNetElementsRO

    ReadOnly Property Net As PNMLNet
    ReadOnly Property Nodes As PNMLNodes
    ReadOnly Property Places As PNMLPlaces
    ReadOnly Property Transitions As IPNMLTransitionsRO
    ReadOnly Property RefOrPlaces As PNMLSequence(Of PNMLRefOrPlace)
    ReadOnly Property Arcs As IPNMLTransPlaceArcsRO
    ReadOnly Property ArcsVirtual As PNMLSequence(Of PNMLPagePlaceArc)
    ReadOnly Property ArcsWithVirtual As PNMLArcSequence
    ''' <summary>
    ''' A new selection over the same net with the same elements.
    ''' </summary>
    Function Clone() As IPNMLSelection
    Function Except(ByVal other As IPNMLSelectionRO) As IPNMLSelection
    ''' <summary>
    ''' Keeps the elements for which crit is true.
    ''' </summary>
    Function OnlyRW(ByVal crit As PNMLNetElementPredicate) As IPNMLSelection
    Function LeftOf(ByVal x As Integer) As IPNMLSelection
    Function RightOf(ByVal x As Integer) As IPNMLSelection
    Function Above(ByVal y As Integer) As IPNMLSelection
    Function Below(ByVal y As Integer) As IPNMLSelection
    ReadOnly Property HasPosition As Boolean
    ReadOnly Property BoundingBox As Rectangle
    ReadOnly Property BoundingBoxMargined As Rectangle
    ReadOnly Property Center As Point
  End Interface

  Public Interface IPNMLSelection
    Inherits IPNMLSelectionRO

    Sub Add(ByVal e As PNMLNetElement)
    Sub Remove(ByVal e As PNMLNetElement)
    Sub Clear()
    Sub AddRange(ByVal items As IPNMLNetElementEnumerable)
    Sub RemoveRange(ByVal items As IPNMLNetElementEnumerable)
    ''' <summary>Setting it moves every element so that the selection is centred there.</summary>
    Shadows Property Center As Point
    ''' <summary>Moves the nodes and the support points.</summary>
    Sub Offset(ByVal delta As Point)
  End Interface

  ''' <summary>
  ''' A PNMLNetElements that remembers a net. Add does not check that an element belongs to that
  ''' net.
  ''' </summary>
  Public Class PNMLSelection
    Inherits PNMLNetElements
    Implements IPNMLSelection

    Private ReadOnly _net As PNMLNet

    Public Sub New(ByVal net As PNMLNet)
      _net = net
    End Sub

    ''' <summary>The node alone, in its net.</summary>
    Public Sub New(ByVal node As PNMLNode)
      ' A node with no container gives a selection whose Net is Nothing.
      Me.New(node.Container)
      Add(node)
    End Sub

    Public ReadOnly Property Net As PNMLNet Implements IPNMLSelectionRO.Net
      Get
        Return _net
      End Get
    End Property

    Public Overrides Sub Add(ByVal e As PNMLNetElement) Implements IPNMLSelection.Add
      MyBase.Add(e)
    End Sub

    Public Overrides Sub Remove(ByVal e As PNMLNetElement) Implements IPNMLSelection.Remove
      MyBase.Remove(e)
    End Sub

    Public Overrides Sub Clear() Implements IPNMLSelection.Clear
      MyBase.Clear()
    End Sub

    Public Overrides Sub AddRange(ByVal items As IPNMLNetElementEnumerable) Implements IPNMLSelection.AddRange
      MyBase.AddRange(items)
    End Sub

    Public Sub RemoveRange(ByVal items As IPNMLNetElementEnumerable) Implements IPNMLSelection.RemoveRange
      ' Goes through Remove one element at a time, so an overriding Remove, such as the observable
      ' one, runs for each element.
      For Each e As PNMLNetElement In items
        Remove(e)
      Next
    End Sub

    Private Function selectionOf(ByVal items As IEnumerable(Of PNMLNetElement)) As PNMLSelection
      ' Every derived selection keeps this selection's net.
      Dim result As New PNMLSelection(_net)
      result.AddRange(New PNMLNetElements(items))
      Return result
    End Function

    Private Function elements() As IEnumerable(Of PNMLNetElement)
      ' A snapshot, so views, Offset and the derived selections are not disturbed by changes made
      ' while they enumerate.
      Return ToArray()
    End Function

    Public ReadOnly Property Nodes As PNMLNodes Implements IPNMLSelectionRO.Nodes
      Get
        Return New PNMLNodes(elements().OfType(Of PNMLNode)())
      End Get
    End Property

    Public ReadOnly Property Places As PNMLPlaces Implements IPNMLSelectionRO.Places
      Get
        Return Filled(Of PNMLPlace, PNMLPlaces)(elements().OfType(Of PNMLPlace)())
      End Get
    End Property

    Public ReadOnly Property Transitions As IPNMLTransitionsRO Implements IPNMLSelectionRO.Transitions
      Get
        Return Filled(Of PNMLTransition, PNMLTransitions)(elements().OfType(Of PNMLTransition)())
      End Get
    End Property

    Public ReadOnly Property RefOrPlaces As PNMLSequence(Of PNMLRefOrPlace) Implements IPNMLSelectionRO.RefOrPlaces
      Get
        Return New PNMLSequence(Of PNMLRefOrPlace)(elements().OfType(Of PNMLRefOrPlace)())
      End Get
    End Property

    Public ReadOnly Property Arcs As IPNMLTransPlaceArcsRO Implements IPNMLSelectionRO.Arcs
      Get
        Return Filled(Of PNMLTransPlaceArc, PNMLTransPlaceArcs)(elements().OfType(Of PNMLTransPlaceArc)())
      End Get
    End Property

    Public ReadOnly Property ArcsVirtual As PNMLSequence(Of PNMLPagePlaceArc) Implements IPNMLSelectionRO.ArcsVirtual
      Get
        Return New PNMLSequence(Of PNMLPagePlaceArc)(elements().OfType(Of PNMLPagePlaceArc)())
      End Get
    End Property

    Public ReadOnly Property ArcsWithVirtual As PNMLArcSequence Implements IPNMLSelectionRO.ArcsWithVirtual
      Get
        Return Filled(Of PNMLArc, PNMLArcSequence)(elements().OfType(Of PNMLArc)())
      End Get
    End Property

    Public Function Clone() As IPNMLSelection Implements IPNMLSelectionRO.Clone
      Return selectionOf(elements())
    End Function

    Public Function Except(ByVal other As IPNMLSelectionRO) As IPNMLSelection Implements IPNMLSelectionRO.Except
      Return selectionOf(elements().Where(Function(e) Not other.Contains(e)))
    End Function

    Public Function OnlyRW(ByVal crit As PNMLNetElementPredicate) As IPNMLSelection Implements IPNMLSelectionRO.OnlyRW
      Return selectionOf(elements().Where(Function(e) crit(e)))
    End Function

    ''' <summary>A node stands at its centre, an arc halfway between its ends.</summary>
    Private Shared Function position(ByVal e As PNMLNetElement) As Point
      If TypeOf e Is PNMLNode Then Return DirectCast(e, PNMLNode).Center
      ' Anything that is not a node is taken to be an arc.
      Dim a As PNMLArc = DirectCast(e, PNMLArc)
      ' Integer midpoint: ends at x 10 and 25 give 17.
      Return New Point((a.sourceNode.cX + a.targetNode.cX) \ 2, (a.sourceNode.cY + a.targetNode.cY) \ 2)
    End Function

    Private Function where(ByVal at As Func(Of Point, Boolean)) As IPNMLSelection
      Return selectionOf(elements().Where(Function(e) at(position(e))))
    End Function

    Public Function LeftOf(ByVal x As Integer) As IPNMLSelection Implements IPNMLSelectionRO.LeftOf
      ' Comparisons are strict, so an element exactly at x is in neither LeftOf nor RightOf.
      Return where(Function(p) p.X < x)
    End Function

    Public Function RightOf(ByVal x As Integer) As IPNMLSelection Implements IPNMLSelectionRO.RightOf
      Return where(Function(p) p.X > x)
    End Function

    ''' <summary>y grows downwards.</summary>
    Public Function Above(ByVal y As Integer) As IPNMLSelection Implements IPNMLSelectionRO.Above
      Return where(Function(p) p.Y < y)
    End Function

    Public Function Below(ByVal y As Integer) As IPNMLSelection Implements IPNMLSelectionRO.Below
      Return where(Function(p) p.Y > y)
    End Function

    ''' <summary>The node bounds and support points; Nothing when there are none.</summary>
    Private Function boxes() As List(Of Rectangle)
      ' Arcs add only their support points, as zero-size rectangles. A selection of arcs without
      ' support points therefore has no position.
      Dim result As New List(Of Rectangle)
      For Each e As PNMLNetElement In elements()
        If TypeOf e Is PNMLNode Then
          result.Add(DirectCast(e, PNMLNode).Bounds)
        Else
          For Each p As Point In DirectCast(e, PNMLArc).SupportPoints
            result.Add(New Rectangle(p, Size.Empty))
          Next
        End If
      Next
      Return result
    End Function

    Public ReadOnly Property HasPosition As Boolean Implements IPNMLSelectionRO.HasPosition
      Get
        Return boxes().Count > 0
      End Get
    End Property

    Public ReadOnly Property BoundingBox As Rectangle Implements IPNMLSelectionRO.BoundingBox
      Get
        Dim all As List(Of Rectangle) = boxes()
        If all.Count = 0 Then Return Rectangle.Empty
        ' Union of the rectangles. A zero-size rectangle still widens the union to cover its
        ' point.
        Return all.Aggregate(Function(a, b) Rectangle.Union(a, b))
      End Get
    End Property

    ''' <summary>The bounding box grown by half a node on every side.</summary>
    Public ReadOnly Property BoundingBoxMargined As Rectangle Implements IPNMLSelectionRO.BoundingBoxMargined
      Get
        Dim result As Rectangle = BoundingBox
        ' Half of 40 on each side: a box at (0,0,100,50) becomes (-20,-20,140,90).
        result.Inflate(PNMLNode.DefaultSize.Width \ 2, PNMLNode.DefaultSize.Height \ 2)
        Return result
      End Get
    End Property

    Public Property Center As Point Implements IPNMLSelection.Center
      Get
        ' An empty selection gives the centre of Rectangle.Empty.
        Return New Drawing.RectangleByC(BoundingBox).Center
      End Get
      Set(ByVal value As Point)
        Dim now As Point = Center
        ' Moves everything by the difference between the two centres: setting (80,40) when the
        ' centre is (50,50) offsets by (30,-10).
        Offset(New Point(value.X - now.X, value.Y - now.Y))
      End Set
    End Property

    ''' <summary>
    ''' Private explicit implementation, so the read-only interface gets the same value as the
    ''' public Center.
    ''' </summary>
    Private ReadOnly Property centerRO As Point Implements IPNMLSelectionRO.Center
      Get
        Return Center
      End Get
    End Property

    Public Sub Offset(ByVal delta As Point) Implements IPNMLSelection.Offset
      For Each e As PNMLNetElement In elements()
        ' Nodes shift their centres; arcs handle the shift through their own Offset.
        e.Offset(delta.X, delta.Y)
      Next
    End Sub
  End Class

  ''' <summary>
  ''' A selection that tells of each real change: Adding and Removing for each element, Clearing
  ''' with what Clear took away, then Changed.
  ''' </summary>
  Public Class PNMLObservableSelection
    Inherits PNMLSelection

    Public Event Changed()
    Public Event Adding(ByVal e As PNMLNetElement)
    Public Event Removing(ByVal e As PNMLNetElement)
    Public Event Clearing(ByVal items As IPNMLNetElementEnumerable)

    Public Sub New(ByVal net As PNMLNet)
      MyBase.New(net)
    End Sub

    Public Overrides Sub Add(ByVal e As PNMLNetElement)
      ' Nothing and elements already present are ignored and raise no event.
      If e Is Nothing OrElse Contains(e) Then Return
      MyBase.Add(e)
      ' Events come after the change, so handlers already see the new contents.
      RaiseEvent Adding(e)
      RaiseEvent Changed()
    End Sub

    Public Overrides Sub Remove(ByVal e As PNMLNetElement)
      ' An element that is not present raises nothing.
      If Not Contains(e) Then Return
      MyBase.Remove(e)
      RaiseEvent Removing(e)
      RaiseEvent Changed()
    End Sub

    Public Overrides Sub Clear()
      If IsEmpty() Then Return
      ' The copy is taken before clearing so that Removing and Clearing can report what was taken
      ' away. An empty selection returns early and raises nothing.
      Dim items As New PNMLNetElements(ToArray())
      MyBase.Clear()
      For Each e As PNMLNetElement In items
        ' Each element gets its own Removing, followed by one Clearing and one Changed for the
        ' whole batch.
        RaiseEvent Removing(e)
      Next
      RaiseEvent Clearing(items)
      RaiseEvent Changed()
    End Sub
  End Class
End Namespace
