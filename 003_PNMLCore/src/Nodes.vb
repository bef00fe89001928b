Imports PNML.Collections
Imports PNMLUtilities

Namespace PNML
  ''' <summary>
  ''' Base of every node and arc. The constructor adds the element to its container's list right
  ''' away, so ElementsOf, ContentAsSelection and the copy order see it as soon as the base
  ''' constructor runs. A Nothing container gives an element that belongs to no net and is never
  ''' registered.
  ''' </summary>
  Public MustInherit Class PNMLNetElement
    Implements Deletable

    ''' <summary>
    ''' Fixed at construction: an element never moves to another net. Copying makes a new element in
    ''' the target net instead.
    ''' </summary>
    Private ReadOnly _container As PNMLNet
    ''' <summary>
    ''' Set once by Delete and never cleared. Subclass Delete overrides read it through IsDeleted so
    ''' that their extra work also runs only once.
    ''' </summary>
    Private _deleted As Boolean

    Protected Sub New(ByVal container As PNMLNet)
      _container = container
      ' Registration happens before any subclass constructor body runs. PNMLPage's _net and
      ' PNMLReferencePlace's _ref and _arc are therefore still unset at the moment the net first
      ' holds the element.
      If container IsNot Nothing Then container.AddElement(Me)
    End Sub

    Public ReadOnly Property Container As PNMLNet
      Get
        Return _container
      End Get
    End Property

    Public Property Name As String = ""
    Public Property Description As String = ""

    ''' <summary>
    ''' Takes the element out of its net; a second call does nothing. Properties stay readable.
    ''' </summary>
    Public Overridable Sub Delete() Implements Deletable.Delete
      ' The flag is set before removal, so any repeated call made during or after the removal
      ' returns at once.
      If _deleted Then Return
      _deleted = True
      If _container IsNot Nothing Then _container.RemoveElement(Me)
    End Sub

    Friend ReadOnly Property IsDeleted As Boolean
      Get
        Return _deleted
      End Get
    End Property

    ''' <summary>
    ''' Makes one copy of this element in target, its references replaced by their images in map,
    ''' and maps this element to the copy. An element that cannot be copied is left out.
    ''' </summary>
    Public Overridable Sub CopyToUsing(ByVal target As PNMLNet, ByVal map As PNMLNetElementBijection)
    End Sub

    ''' <summary>
    ''' For a node this moves the centre and keeps the size.
    ''' </summary>
    Public MustOverride Sub Offset(ByVal dx As Integer, ByVal dy As Integer)

    ''' <summary>
    ''' Shared tail of the CopyToUsing overrides. It copies name and description and records the
    ''' original-to-copy pair in map. Because it is called last, the copy is mapped only after it
    ''' has been built and added to target.
    ''' </summary>
    Protected Sub copyTextTo(ByVal copy As PNMLNetElement, ByVal map As PNMLNetElementBijection)
      copy.Name = Name
      copy.Description = Description
      map.SetOf(Me, copy)
    End Sub
  End Class

  Public MustInherit Class PNMLNode
    Inherits PNMLNetElement

    ''' <summary>
    ''' A node is stored as centre plus size. The edge properties are derived from these, so setting
    ''' Dimension keeps the centre where it is.
    ''' </summary>
    Private _center As Point
    Private _size As Size

    Protected Sub New(ByVal center As Point, ByVal size As Size, ByVal net As PNMLNet)
      MyBase.New(net)
      _center = center
      _size = size
    End Sub

    Public Shared ReadOnly Property DefaultSize As Size
      Get
        ' A new Size on every call, 40 by 40; selections use half of it as their margin.
        Return New Size(40, 40)
      End Get
    End Property

    Public Property Center As Point
      Get
        Return _center
      End Get
      Set(ByVal value As Point)
        _center = value
      End Set
    End Property

    Public ReadOnly Property cX As Integer
      Get
        Return _center.X
      End Get
    End Property

    Public ReadOnly Property cY As Integer
      Get
        Return _center.Y
      End Get
    End Property

    Public ReadOnly Property Left As Integer
      Get
        ' Integer division puts an odd extra pixel on the right. For centre X 100 and width 41,
        ' Left is 100 - 20 = 80 and Right is 80 + 41 = 121.
        Return _center.X - _size.Width \ 2
      End Get
    End Property

    Public ReadOnly Property Top As Integer
      Get
        Return _center.Y - _size.Height \ 2
      End Get
    End Property

    Public ReadOnly Property Right As Integer
      Get
        Return Left + _size.Width
      End Get
    End Property

    Public ReadOnly Property Bottom As Integer
      Get
        Return Top + _size.Height
      End Get
    End Property

    ''' <summary>Setting it moves and resizes the node.</summary>
    Public Property Bounds As Rectangle
      Get
        Return New Rectangle(Left, Top, _size.Width, _size.Height)
      End Get
      Set(ByVal value As Rectangle)
        ' The size is set first, and the centre is taken from value itself, so the result does not
        ' depend on the node's old size.
        _size = value.Size
        _center = New Drawing.RectangleByC(value).Center
      End Set
    End Property

    Public Property Dimension As Size
      Get
        Return _size
      End Get
      Set(ByVal value As Size)
        _size = value
      End Set
    End Property

    Public Overridable ReadOnly Property IsHollow As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides Sub Offset(ByVal dx As Integer, ByVal dy As Integer)
      ' Point is a structure. Calling Offset on the field changes the stored centre in place;
      ' calling it on the Center property would change only a copy.
      _center.Offset(dx, dy)
    End Sub

    ''' <summary>Deletes the node with its arcs.</summary>
    Public Overrides Sub Delete()
      If IsDeleted Then Return
      ' ElementsOf snapshots the container with ToArray, so deleting arcs inside this loop does
      ' not disturb the enumeration. Arcs go first, then the node leaves its net.
      For Each arc As PNMLArc In ConnectingArcsWithVirtual
        arc.Delete()
      Next
      MyBase.Delete()
    End Sub

    Private Function arcs() As IEnumerable(Of PNMLArc)
      ' Arcs are not stored on the node. Each call scans every arc of the container and keeps
      ' those that touch this node, so the cost grows with the size of the net. A node with no
      ' container has no arcs.
      If Container Is Nothing Then Return New PNMLArc() {}
      Return Container.ElementsOf(Of PNMLArc)().Where(Function(a) a.Touches(Me))
    End Function

    Friend Function connectingArcsOf() As IEnumerable(Of PNMLTransPlaceArc)
      ' Only place-transition arcs; page-place arcs are left out.
      Return arcs().OfType(Of PNMLTransPlaceArc)()
    End Function

    Public ReadOnly Property ConnectingArcs As IPNMLTransPlaceArcsRO
      Get
        Return Filled(Of PNMLTransPlaceArc, PNMLTransPlaceArcs)(connectingArcsOf())
      End Get
    End Property

    Public ReadOnly Property ConnectingArcsWithVirtual As PNMLArcSequence
      Get
        Return Filled(Of PNMLArc, PNMLArcSequence)(arcs())
      End Get
    End Property

    Public ReadOnly Property ConnectingVirtualArcs As PNMLSequence(Of PNMLPagePlaceArc)
      Get
        Return New PNMLSequence(Of PNMLPagePlaceArc)(arcs().OfType(Of PNMLPagePlaceArc)())
      End Get
    End Property

    Public Function AnArcExistsBetween(ByVal other As PNMLNode) As Boolean
      ' The search covers only arcs of this node's own container.
      Return arcs().Any(Function(a) a.Touches(other))
    End Function

    ''' <summary>
    ''' shiftSoFar, grown down or right just enough that the node moved by it overlaps none of the
    ''' obstacles by more than half of the smaller width and height.
    ''' </summary>
    Public Function ShiftFurtherDownRightRequiredToAvoidMoreThanHalfOverlapping(ByVal obstacles As PNMLNodes, ByVal shiftSoFar As Point) As Point
      ' The search starts from the caller's shift and only ever adds to it, to the right or
      ' downwards. It stops after the first round with no move, or after at most 10 times the
      ' obstacle count plus one rounds.
      Dim shift As Point = shiftSoFar
      For round As Integer = 0 To 10 * obstacles.Count()
        Dim moved As Boolean = False
        For Each o As PNMLNode In obstacles
          ' A node listed among the obstacles never blocks itself.
          If o Is Me Then Continue For
          ' Bounds are re-read for each obstacle because shift may already have grown earlier in
          ' this round.
          Dim r As Rectangle = Bounds
          r.Offset(shift)
          Dim ob As Rectangle = o.Bounds
          Dim overlap As Rectangle = Rectangle.Intersect(r, ob)
          ' Overlap counts only when it is more than half of the smaller side in both directions.
          ' Two 40 by 40 boxes overlapping 25 wide and 10 high give 50 > 40 but 20 > 40 is false,
          ' so there is no move.
          If overlap.Width * 2 > Math.Min(r.Width, ob.Width) AndAlso overlap.Height * 2 > Math.Min(r.Height, ob.Height) Then
            ' dx moves r's left edge onto ob's right edge, and dy moves r's top onto ob's bottom;
            ' the smaller of the two is applied. Example: r at (0,0,40,40) and ob at (10,5,40,40)
            ' overlap 30 by 35. dx = 50, dy = 45, so shift.Y grows by 45 and r's top meets ob's
            ' bottom.
            Dim dx As Integer = ob.Right - r.Left
            Dim dy As Integer = ob.Bottom - r.Top
            If dx <= dy Then shift.X += dx Else shift.Y += dy
            moved = True
          End If
        Next
        ' No move in a whole round means the current shift clears every obstacle.
        If Not moved Then Exit For
      Next
      Return shift
    End Function
  End Class

  Public MustInherit Class PNMLRefOrPlace
    Inherits PNMLNode

    Protected Sub New(ByVal center As Point, ByVal size As Size, ByVal net As PNMLNet)
      MyBase.New(center, size, net)
    End Sub

    ''' <summary>Me, or the place this node ultimately refers to.</summary>
    Public MustOverride ReadOnly Property MyPlace As PNMLPlace

    Public ReadOnly Property AdjacentSubnets As PNMLPages
      Get
        ' The pages are taken from the processNode end of this node's page-place arcs.
        Return Filled(Of PNMLPage, PNMLPages)(ConnectingVirtualArcs.Select(Function(a) CType(a.processNode, PNMLPage)))
      End Get
    End Property

    Public ReadOnly Property AdjacentTransitions As PNMLTransitions
      Get
        ' Every place-transition arc is taken, without any filter on direction.
        Return transitionsWhere(Function(a) True)
      End Get
    End Property

    ''' <summary>Whether a reference place in some page stands for this node.</summary>
    Public Function IsReferredTo() As Boolean
      Return Not ConnectingVirtualArcs.IsEmpty()
    End Function

    ''' <summary>Own arcs, and those of the reference places that stand for this node.</summary>
    Public ReadOnly Property ConnectingArcsInclRefs As PNMLTransPlaceArcs
      Get
        ' Recursion through each virtual arc's Pin also gathers the arcs of reference places
        ' nested further down. The recursion ends at pins that have no virtual arcs of their own.
        Dim viaPins = ConnectingVirtualArcs.SelectMany(Function(v) v.Pin.ConnectingArcsInclRefs)
        Return Filled(Of PNMLTransPlaceArc, PNMLTransPlaceArcs)(connectingArcsOf().Concat(viaPins))
      End Get
    End Property

    Private Function transitionsWhere(ByVal take As Func(Of PNMLTransPlaceArc, Boolean)) As PNMLTransitions
      ' Direction comes from the arc's token counts, not from which end is the source: produced
      ' tokens mean the transition puts into this node, consumed tokens mean it takes from it.
      Return Filled(Of PNMLTransition, PNMLTransitions)(connectingArcsOf().Where(take).Select(Function(a) a.transNode))
    End Function

    ''' <summary>The transitions putting tokens into this node.</summary>
    Public ReadOnly Property Preset As IPNMLTransitionsCountableRO
      Get
        ' An arc with both counts positive puts its transition into both Preset and Postset.
        Return transitionsWhere(Function(a) a.NrTokensProduced > 0)
      End Get
    End Property

    ''' <summary>The transitions taking tokens from this node.</summary>
    Public ReadOnly Property Postset As IPNMLTransitionsCountableRO
      Get
        Return transitionsWhere(Function(a) a.NrTokensConsumed > 0)
      End Get
    End Property
  End Class

  Public Class PNMLTokenContent
    Public Sub New()
    End Sub
  End Class

  ''' <summary>The tokens of a place.</summary>
  Public Class PNMLMarking
    Inherits PNMLSequence(Of PNMLTokenContent)

    ''' <summary>Removes one token drawn with gen.</summary>
    Public Sub RemoveAny(ByVal gen As IUniform01RandomGenerator)
      ' Each call removes one token, chosen with gen.
      Remove(Any(gen))
    End Sub
  End Class

  Public Class PNMLPlace
    Inherits PNMLRefOrPlace

    ''' <summary>
    ''' Created with the place and never replaced; Marking hands out this same object for reading
    ''' and editing.
    ''' </summary>
    Private ReadOnly _marking As New PNMLMarking

    Public Sub New(ByVal isStore As Boolean, ByVal isCaseSensitive As Boolean, ByVal center As Point, ByVal size As Size, ByVal net As PNMLNet)
      MyBase.New(center, size, net)
      Me.IsStore = isStore
      Me.IsCaseSensitive = isCaseSensitive
    End Sub

    Public Property IsStore As Boolean
    Public Property IsCaseSensitive As Boolean

    ''' <summary>A store holds data, not cases or tokens.</summary>
    Public ReadOnly Property CanHaveCase As Boolean
      Get
        Return Not IsStore
      End Get
    End Property

    Public ReadOnly Property CanHaveTokens As Boolean
      Get
        Return Not IsStore
      End Get
    End Property

    Public ReadOnly Property Marking As PNMLMarking
      Get
        Return _marking
      End Get
    End Property

    Public Overrides ReadOnly Property MyPlace As PNMLPlace
      Get
        Return Me
      End Get
    End Property

    Private Function arcsWhere(ByVal take As Func(Of PNMLTransPlaceArc, Boolean)) As PNMLTransPlaceArcs
      Return Filled(Of PNMLTransPlaceArc, PNMLTransPlaceArcs)(connectingArcsOf().Where(take))
    End Function

    Private Function arcsWithVirtualWhere(ByVal take As Func(Of PNMLArc, Boolean)) As PNMLArcSequence
      ' Unlike arcsWhere, this includes page-place arcs, so the filter works on the PNMLArc token
      ' counts.
      Return Filled(Of PNMLArc, PNMLArcSequence)(ConnectingArcsWithVirtual.Where(take))
    End Function

    ''' <summary>Arcs bringing tokens in.</summary>
    Public ReadOnly Property InputArcs As PNMLTransPlaceArcs
      Get
        Return arcsWhere(Function(a) a.NrTokensProduced > 0)
      End Get
    End Property

    ''' <summary>Arcs taking tokens out.</summary>
    Public ReadOnly Property OutputArcs As PNMLTransPlaceArcs
      Get
        Return arcsWhere(Function(a) a.NrTokensConsumed > 0)
      End Get
    End Property

    Public ReadOnly Property InputArcsWithVirtual As PNMLArcSequence
      Get
        Return arcsWithVirtualWhere(Function(a) a.NrTokensProduced > 0)
      End Get
    End Property

    Public ReadOnly Property OutputArcsWithVirtual As PNMLArcSequence
      Get
        Return arcsWithVirtualWhere(Function(a) a.NrTokensConsumed > 0)
      End Get
    End Property

    Public Overrides Sub CopyToUsing(ByVal target As PNMLNet, ByVal map As PNMLNetElementBijection)
      ' Tokens carry no data, so the copy gets the same number of new tokens; no token object is
      ' shared with the original.
      Dim copy As New PNMLPlace(IsStore, IsCaseSensitive, Center, Dimension, target)
      For Each t As PNMLTokenContent In Marking
        copy.Marking.Add(New PNMLTokenContent)
      Next
      copyTextTo(copy, map)
    End Sub
  End Class

  ''' <summary>
  ''' The node inside a page's net that stands for Ref, a place of the net holding the page; Arc
  ''' joins the page and Ref there.
  ''' </summary>
  Public Class PNMLReferencePlace
    Inherits PNMLRefOrPlace

    ''' <summary>
    ''' Ref may itself be a reference place; MyPlace follows the chain until it reaches a PNMLPlace.
    ''' </summary>
    Private ReadOnly _ref As PNMLRefOrPlace
    Private ReadOnly _arc As PNMLPagePlaceArc

    Public Sub New(ByVal center As Point, ByVal size As Size, ByVal ref As PNMLRefOrPlace, ByVal container As PNMLNet)
      MyBase.New(center, size, container)
      _ref = ref
      ' The page-place arc is made only when the container is a page's net. It joins that page to
      ' this node; in any other net _arc stays Nothing.
      If TypeOf container Is PNMLSubNet Then _arc = New PNMLPagePlaceArc(DirectCast(container, PNMLSubNet).Container, Me)
    End Sub

    Public ReadOnly Property Ref As PNMLRefOrPlace
      Get
        Return _ref
      End Get
    End Property

    Public ReadOnly Property Arc As PNMLPagePlaceArc
      Get
        Return _arc
      End Get
    End Property

    Public ReadOnly Property ArcType As String
      Get
        Return _arc.FullType
      End Get
    End Property

    Public Overrides ReadOnly Property MyPlace As PNMLPlace
      Get
        ' Recursion down the Ref chain; it ends at a PNMLPlace, which returns itself.
        Return _ref.MyPlace
      End Get
    End Property

    Public Overrides Sub Delete()
      If IsDeleted Then Return
      ' The base Delete removes the node and the arcs found in its own net. _arc is then deleted
      ' explicitly, and a repeated Delete on it does nothing.
      MyBase.Delete()
      If _arc IsNot Nothing Then _arc.Delete()
    End Sub

    ''' <summary>
    ''' A reference place where target is the net of a page beside the image of Ref; elsewhere a
    ''' plain place like the one referred to.
    ''' </summary>
    Public Overrides Sub CopyToUsing(ByVal target As PNMLNet, ByVal map As PNMLNetElementBijection)
      ' Uses Ref's copy if one was made earlier in the same copy, and Ref itself otherwise. In
      ' CopyFrom, places come before pages, so a Ref in the enclosing net is already mapped by the
      ' time a page's content is copied.
      Dim newRef As PNMLRefOrPlace = If(TryCast(map.Of(_ref), PNMLRefOrPlace), _ref)
      Dim copy As PNMLNode
      ' The copy stays a reference place only if target is the net of a page that sits in newRef's
      ' own net. Otherwise it becomes a plain place with the store and case flags of the place at
      ' the end of the chain; tokens are not copied.
      If TypeOf target Is PNMLSubNet AndAlso DirectCast(target, PNMLSubNet).Container.Container Is newRef.Container Then
        copy = New PNMLReferencePlace(Center, Dimension, newRef, target)
      Else
        copy = New PNMLPlace(MyPlace.IsStore, MyPlace.IsCaseSensitive, Center, Dimension, target)
      End If
      copyTextTo(copy, map)
    End Sub
  End Class

  Public MustInherit Class PNMLProcess
    Inherits PNMLNode

    Protected Sub New(ByVal center As Point, ByVal size As Size, ByVal net As PNMLNet)
      MyBase.New(center, size, net)
    End Sub
  End Class

  Public Class PNMLRole
  End Class

  Public Class PNMLTransition
    Inherits PNMLProcess

    ''' <summary>
    ''' Copies receive the same role objects, not new ones.
    ''' </summary>
    Private ReadOnly _roles As New PNMLSequence(Of PNMLRole)

    Public Sub New(ByVal isXor As Boolean, ByVal center As Point, ByVal size As Size, ByVal net As PNMLNet)
      MyBase.New(center, size, net)
      Me.IsXor = isXor
    End Sub

    Public Property IsXor As Boolean
    Public Property IsTimed As Boolean
    Public Property ProcessingTimeMean As Double
    Public Property ProcessingTimeDeviation As Double
    Public Property ProcessingCostFixed As Double
    Public Property ProcessingCostPerTimeUnit As Double

    ''' <summary>An XOR transition only routes; it takes no time.</summary>
    Public ReadOnly Property CanHaveTime As Boolean
      Get
        Return Not IsXor
      End Get
    End Property

    Public ReadOnly Property PossibleRoles As PNMLSequence(Of PNMLRole)
      Get
        Return _roles
      End Get
    End Property

    Public Sub AddRole(ByVal r As PNMLRole)
      _roles.Add(r)
    End Sub

    ''' <summary>No input place.</summary>
    Public ReadOnly Property IsEmitter As Boolean
      Get
        ' Preset here is this class's own Preset, the places consumed from, which hides the
        ' inherited node property.
        Return Preset.IsEmpty()
      End Get
    End Property

    ''' <summary>No output place.</summary>
    Public ReadOnly Property IsCollector As Boolean
      Get
        Return Postset.IsEmpty()
      End Get
    End Property

    ''' <summary>Arcs putting tokens into places.</summary>
    Public ReadOnly Property OutputArcs As PNMLTransPlaceArcs
      Get
        ' Seen from the transition, output arcs are those that produce tokens into places.
        Return Filled(Of PNMLTransPlaceArc, PNMLTransPlaceArcs)(connectingArcsOf().Where(Function(a) a.NrTokensProduced > 0))
      End Get
    End Property

    Private Function placesWhere(ByVal take As Func(Of PNMLTransPlaceArc, Boolean)) As PNMLSequence(Of PNMLRefOrPlace)
      ' Each place appears once per matching arc, and reference places are included as they stand.
      Return New PNMLSequence(Of PNMLRefOrPlace)(connectingArcsOf().Where(take).Select(Function(a) a.placeNode))
    End Function

    ''' <summary>The places this transition takes tokens from.</summary>
    Public ReadOnly Property Preset As PNMLSequence(Of PNMLRefOrPlace)
      Get
        Return placesWhere(Function(a) a.NrTokensConsumed > 0)
      End Get
    End Property

    ''' <summary>The places this transition puts tokens into.</summary>
    Public ReadOnly Property Postset As PNMLSequence(Of PNMLRefOrPlace)
      Get
        Return placesWhere(Function(a) a.NrTokensProduced > 0)
      End Get
    End Property

    Public Overrides Sub CopyToUsing(ByVal target As PNMLNet, ByVal map As PNMLNetElementBijection)
      Dim copy As New PNMLTransition(IsXor, Center, Dimension, target) With {
        .IsTimed = IsTimed, .ProcessingTimeMean = ProcessingTimeMean, .ProcessingTimeDeviation = ProcessingTimeDeviation,
        .ProcessingCostFixed = ProcessingCostFixed, .ProcessingCostPerTimeUnit = ProcessingCostPerTimeUnit}
      For Each r As PNMLRole In _roles
        copy.AddRole(r)
      Next
      copyTextTo(copy, map)
    End Sub
  End Class

  ''' <summary>A node holding a net of its own.</summary>
  Public Class PNMLPage
    Inherits PNMLProcess

    ''' <summary>
    ''' Built in the constructor and never replaced; the subnet points back to this page as its
    ''' Container.
    ''' </summary>
    Private ReadOnly _net As PNMLSubNet

    Public Sub New(ByVal center As Point, ByVal size As Size, ByVal net As PNMLNet)
      MyBase.New(center, size, net)
      ' This runs after the base constructor has already added the page to its net, so _net is
      ' Nothing during that registration.
      _net = New PNMLSubNet(Me)
    End Sub

    Public ReadOnly Property net As PNMLSubNet
      Get
        Return _net
      End Get
    End Property

    ''' <summary>Made by Converting.Xor4Trans: one place chosen between its transitions.</summary>
    Public Property IsPlaceXor As Boolean

    ''' <summary>Deletes the page with its arcs and its content.</summary>
    Public Overrides Sub Delete()
      If IsDeleted Then Return
      ' The page and its arcs go first. The content is then deleted from a fresh selection, a
      ' snapshot, so removals do not disturb the loop. This also deletes the reference places
      ' inside, and with them their page-place arcs.
      MyBase.Delete()
      For Each e As PNMLNetElement In _net.ContentAsSelection
        e.Delete()
      Next
    End Sub

    ''' <summary>Copies the page without its content.</summary>
    Public Overrides Sub CopyToUsing(ByVal target As PNMLNet, ByVal map As PNMLNetElementBijection)
      ' Only the empty page is made here. CopyFrom then copies the content into map.Of(page).net
      ' afterwards.
      copyTextTo(New PNMLPage(Center, Dimension, target) With {.IsPlaceXor = IsPlaceXor}, map)
    End Sub
  End Class

  Public Class PNMLComment
    Inherits PNMLNode

    Public Sub New(ByVal center As Point, ByVal size As Size, ByVal net As PNMLNet)
      MyBase.New(center, size, net)
    End Sub
  End Class

  ''' <summary>A frame drawn inside a page; it is hollow.</summary>
  Public Class PNMLInPage
    Inherits PNMLNode

    Public Sub New(ByVal center As Point, ByVal size As Size, ByVal net As PNMLNet)
      MyBase.New(center, size, net)
    End Sub

    Public Overrides ReadOnly Property IsHollow As Boolean
      Get
        ' A hollow node is drawn as a frame; other node kinds report False.
        Return True
      End Get
    End Property
  End Class
End Namespace
