Imports PNML.Collections

Namespace PNML
  ''' <summary>
  ''' An arc between a place and a process. Its type and the tokens it consumes from and produces
  ''' into the place go together: for "inflow", "outflow" and "biflow" the counts decide the type.
  ''' </summary>
  Public MustInherit Class PNMLArc
    Inherits PNMLNetElement

    Private _fullType As String
    Private _consumed As Integer
    Private _produced As Integer
    Private _supportPoints As New Points

    Protected Sub New(ByVal fullType As String, ByVal container As PNMLNet)
      MyBase.New(container)
      setType(fullType)
    End Sub

    Public MustOverride ReadOnly Property sourceNode As PNMLNode
    Public MustOverride ReadOnly Property targetNode As PNMLNode

    ''' <summary>The arc's place-side end.</summary>
    Protected MustOverride ReadOnly Property placeEnd As PNMLNode
    ''' <summary>The arc's process-side end.</summary>
    Protected MustOverride ReadOnly Property processEnd As PNMLNode

    Friend Function Touches(ByVal n As PNMLNode) As Boolean
      Return n IsNot Nothing AndAlso (placeEnd Is n OrElse processEnd Is n)
    End Function

    ''' <summary>The place end is the source, except for an arc that only produces.</summary>
    Protected ReadOnly Property flowsToPlace As Boolean
      Get
        Return NrTokensProduced > 0 AndAlso NrTokensConsumed = 0
      End Get
    End Property

    ''' <summary>The list itself: changes to it change the arc.</summary>
    Public Property SupportPoints As Points
      Get
        Return _supportPoints
      End Get
      Set(ByVal value As Points)
        _supportPoints = value
      End Set
    End Property

    ''' <summary>The first support point; without any, the target's centre.</summary>
    Public Property SourceAdjacentPoint As Point
      Get
        If _supportPoints.Count = 0 Then Return targetNode.Center
        Return _supportPoints(1)
      End Get
      Set(ByVal value As Point)
        If _supportPoints.Count = 0 Then _supportPoints.Add(value) Else _supportPoints(1) = value
      End Set
    End Property

    ''' <summary>The last support point; without any, the source's centre.</summary>
    Public Property TargetAdjacentPoint As Point
      Get
        If _supportPoints.Count = 0 Then Return sourceNode.Center
        Return _supportPoints(_supportPoints.Count)
      End Get
      Set(ByVal value As Point)
        If _supportPoints.Count = 0 Then _supportPoints.Add(value) Else _supportPoints(_supportPoints.Count) = value
      End Set
    End Property

    Public Overridable ReadOnly Property FullType As String
      Get
        Return _fullType
      End Get
    End Property

    Public Overridable ReadOnly Property NrTokensConsumed As Integer
      Get
        Return _consumed
      End Get
    End Property

    Public Overridable ReadOnly Property NrTokensProduced As Integer
      Get
        Return _produced
      End Get
    End Property

    Public Sub SetNrTokensConsumed(ByVal n As Integer)
      _consumed = n
      typeFromCounts()
    End Sub

    Public Sub SetNrTokensProduced(ByVal n As Integer)
      _produced = n
      typeFromCounts()
    End Sub

    Private Sub typeFromCounts()
      If Not PNMLTransPlaceArc.IsDirectedChannelType(_fullType) Then Return
      If _consumed > 0 AndAlso _produced > 0 Then
        _fullType = "biflow"
      ElseIf _consumed > 0 Then
        _fullType = "inflow"
      ElseIf _produced > 0 Then
        _fullType = "outflow"
      End If
    End Sub

    ''' <summary>Sets the type, and token counts that fit it.</summary>
    Friend Sub setType(ByVal t As String)
      _fullType = t
      Select Case t
        Case "inflow"
          If _consumed = 0 Then _consumed = Math.Max(1, _produced)
          _produced = 0
        Case "outflow"
          If _produced = 0 Then _produced = Math.Max(1, _consumed)
          _consumed = 0
        Case "biflow"
          If _consumed = 0 Then _consumed = Math.Max(1, _produced)
          If _produced = 0 Then _produced = Math.Max(1, _consumed)
        Case Else
          _consumed = 0
          _produced = 0
      End Select
    End Sub

    ''' <summary>Same ends and the same support points along the way.</summary>
    Public Function CoincidesWith(ByVal other As PNMLArc) As Boolean
      If other Is Nothing Then Return False
      If other.placeEnd IsNot placeEnd OrElse other.processEnd IsNot processEnd Then Return False
      Dim mine As New List(Of Point)
      For Each p As Point In _supportPoints
        mine.Add(p)
      Next
      Dim theirs As New List(Of Point)
      For Each p As Point In other.SupportPoints
        theirs.Add(p)
      Next
      If other.sourceNode IsNot sourceNode Then theirs.Reverse()
      Return mine.SequenceEqual(theirs)
    End Function

    ''' <summary>Moves the support points.</summary>
    Public Overrides Sub Offset(ByVal dx As Integer, ByVal dy As Integer)
      For i As Integer = 1 To _supportPoints.Count
        Dim p As Point = _supportPoints(i)
        p.Offset(dx, dy)
        _supportPoints(i) = p
      Next
    End Sub

    Protected Sub copyArcTo(ByVal copy As PNMLArc, ByVal map As PNMLNetElementBijection)
      copy._fullType = _fullType
      copy._consumed = _consumed
      copy._produced = _produced
      copy._supportPoints = _supportPoints.Clone()
      copyTextTo(copy, map)
    End Sub
  End Class

  Public Class PNMLTransPlaceArc
    Inherits PNMLArc

    Private ReadOnly _trans As PNMLTransition
    Private ReadOnly _place As PNMLRefOrPlace

    ''' <summary>A new arc in the transition's net; the type gives it one token on each side it names.</summary>
    Public Sub New(ByVal fullType As String, ByVal trans As PNMLTransition, ByVal place As PNMLRefOrPlace)
      MyBase.New(fullType, trans.Container)
      _trans = trans
      _place = place
    End Sub

    Public ReadOnly Property transNode As PNMLTransition
      Get
        Return _trans
      End Get
    End Property

    Public ReadOnly Property placeNode As PNMLRefOrPlace
      Get
        Return _place
      End Get
    End Property

    Protected Overrides ReadOnly Property placeEnd As PNMLNode
      Get
        Return _place
      End Get
    End Property

    Protected Overrides ReadOnly Property processEnd As PNMLNode
      Get
        Return _trans
      End Get
    End Property

    Public Overrides ReadOnly Property sourceNode As PNMLNode
      Get
        Return If(flowsToPlace, CType(_trans, PNMLNode), _place)
      End Get
    End Property

    Public Overrides ReadOnly Property targetNode As PNMLNode
      Get
        Return If(flowsToPlace, CType(_place, PNMLNode), _trans)
      End Get
    End Property

    ''' <summary>Channel types on an arc of a channel place, store types on one of a store.</summary>
    Public Function CanSetFullType(ByVal t As String) As Boolean
      If IsStoreType(t) Then Return _place.MyPlace.IsStore
      Return IsChannelType(t) AndAlso Not _place.MyPlace.IsStore
    End Function

    Public Sub SetFullType(ByVal t As String)
      setType(t)
    End Sub

    Public Overrides Sub CopyToUsing(ByVal target As PNMLNet, ByVal map As PNMLNetElementBijection)
      Dim t As PNMLTransition = TryCast(map.Of(_trans), PNMLTransition)
      Dim p As PNMLRefOrPlace = TryCast(map.Of(_place), PNMLRefOrPlace)
      If t Is Nothing OrElse p Is Nothing Then Return
      copyArcTo(New PNMLTransPlaceArc(FullType, t, p), map)
    End Sub

#Region " Arc types "
    Private Const storeAspects As String = "CRUD"

    Friend Shared Function IsChannelType(ByVal t As String) As Boolean
      Return t = "inflow" OrElse t = "outflow" OrElse t = "biflow" OrElse t = "inhibitor" OrElse t = "reset"
    End Function

    ''' <summary>A store type is made of the aspect letters C, R, U and D.</summary>
    Public Shared Function IsStoreType(ByVal t As String) As Boolean
      Return Not String.IsNullOrEmpty(t) AndAlso t.All(Function(c) storeAspects.Contains(c))
    End Function

    ''' <summary>The channel types whose token counts give their direction.</summary>
    Public Shared Function IsDirectedChannelType(ByVal t As String) As Boolean
      Return t = "inflow" OrElse t = "outflow" OrElse t = "biflow"
    End Function

    Public Shared Function CanCombineTypes(ByVal t1 As String, ByVal t2 As String) As Boolean
      If t1 = t2 Then Return True
      If IsDirectedChannelType(t1) AndAlso IsDirectedChannelType(t2) Then Return True
      Return IsStoreType(t1) AndAlso IsStoreType(t2)
    End Function

    Public Shared Function CombinedTypes(ByVal t1 As String, ByVal t2 As String) As String
      If t1 = t2 Then Return t1
      If IsDirectedChannelType(t1) AndAlso IsDirectedChannelType(t2) Then Return "biflow"
      If IsStoreType(t1) AndAlso IsStoreType(t2) Then Return aspects(t1 & t2, Function(c) True)
      Return t1
    End Function

    Public Shared Function OppositeFullType(ByVal t As String) As String
      If t = "inflow" Then Return "outflow"
      If t = "outflow" Then Return "inflow"
      Return t
    End Function

    ''' <summary>
    ''' The store type t with the aspect added or removed; a channel type counts as no aspect.
    ''' A store type keeps its last aspect.
    ''' </summary>
    Public Shared Function WithAspect(ByVal t As String, ByVal aspect As Char, ByVal present As Boolean) As String
      Dim letters As String = If(IsStoreType(t), t, "")
      Dim result As String = aspects(letters & aspect, Function(c) c <> aspect OrElse present)
      If result = "" AndAlso IsStoreType(t) Then Return t
      Return result
    End Function

    Private Shared Function aspects(ByVal letters As String, ByVal keep As Func(Of Char, Boolean)) As String
      Return New String(storeAspects.Where(Function(c) letters.Contains(c) AndAlso keep(c)).ToArray())
    End Function
#End Region
  End Class

  ''' <summary>
  ''' The arc between a page and a place of the net holding it; Pin, inside the page, stands for
  ''' the place. While Pin has arcs, they give this arc's type and token counts.
  ''' </summary>
  Public Class PNMLPagePlaceArc
    Inherits PNMLArc

    Private ReadOnly _page As PNMLPage
    Private ReadOnly _pin As PNMLReferencePlace

    Friend Sub New(ByVal page As PNMLPage, ByVal pin As PNMLReferencePlace)
      MyBase.New("biflow", page.Container)
      _page = page
      _pin = pin
    End Sub

    Public ReadOnly Property Pin As PNMLRefOrPlace
      Get
        Return _pin
      End Get
    End Property

    Public ReadOnly Property processNode As PNMLProcess
      Get
        Return _page
      End Get
    End Property

    Protected Overrides ReadOnly Property placeEnd As PNMLNode
      Get
        Return _pin.Ref
      End Get
    End Property

    Protected Overrides ReadOnly Property processEnd As PNMLNode
      Get
        Return _page
      End Get
    End Property

    Public Overrides ReadOnly Property sourceNode As PNMLNode
      Get
        Return If(flowsToPlace, _page, placeEnd)
      End Get
    End Property

    Public Overrides ReadOnly Property targetNode As PNMLNode
      Get
        Return If(flowsToPlace, placeEnd, _page)
      End Get
    End Property

    Private ReadOnly Property pinArcs As PNMLTransPlaceArcs
      Get
        Return _pin.ConnectingArcsInclRefs
      End Get
    End Property

    Public Overrides ReadOnly Property NrTokensConsumed As Integer
      Get
        Dim arcs As PNMLTransPlaceArcs = pinArcs
        If arcs.IsEmpty() Then Return MyBase.NrTokensConsumed
        Return arcs.Max(Function(a) a.NrTokensConsumed)
      End Get
    End Property

    Public Overrides ReadOnly Property NrTokensProduced As Integer
      Get
        Dim arcs As PNMLTransPlaceArcs = pinArcs
        If arcs.IsEmpty() Then Return MyBase.NrTokensProduced
        Return arcs.Max(Function(a) a.NrTokensProduced)
      End Get
    End Property

    Public Overrides ReadOnly Property FullType As String
      Get
        Dim arcs As PNMLTransPlaceArcs = pinArcs
        If arcs.IsEmpty() Then Return MyBase.FullType
        Dim result As String = arcs.One.FullType
        For Each a As PNMLTransPlaceArc In arcs
          If PNMLTransPlaceArc.CanCombineTypes(result, a.FullType) Then result = PNMLTransPlaceArc.CombinedTypes(result, a.FullType)
        Next
        Return result
      End Get
    End Property

    ''' <summary>Deletes the arc with its pin.</summary>
    Public Overrides Sub Delete()
      If IsDeleted Then Return
      MyBase.Delete()
      _pin.Delete()
    End Sub

    ''' <summary>
    ''' Maps to the arc of the pin's copy; where the pin was not copied but both ends were, a new
    ''' pin in the page's image gets copies of the pin's arcs.
    ''' </summary>
    Public Overrides Sub CopyToUsing(ByVal target As PNMLNet, ByVal map As PNMLNetElementBijection)
      Dim pinCopy As PNMLReferencePlace = TryCast(map.Of(_pin), PNMLReferencePlace)
      If pinCopy Is Nothing Then
        Dim page As PNMLPage = TryCast(map.Of(_page), PNMLPage)
        Dim place As PNMLRefOrPlace = TryCast(map.Of(_pin.Ref), PNMLRefOrPlace)
        If page Is Nothing OrElse place Is Nothing OrElse page.Container IsNot place.Container Then Return
        pinCopy = New PNMLReferencePlace(_pin.Center, _pin.Dimension, place, page.net)
        Dim pinMap As New PNMLNetElementBijection
        pinMap.SetOf(_pin, pinCopy)
        For Each a As PNMLTransPlaceArc In _pin.ConnectingArcs
          pinMap.SetOf(a.transNode, a.transNode)
          a.CopyToUsing(page.net, pinMap)
        Next
      End If
      pinCopy.Arc.SupportPoints = SupportPoints.Clone()
      map.SetOf(Me, pinCopy.Arc)
    End Sub
  End Class
End Namespace
