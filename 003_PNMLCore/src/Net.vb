Imports PNML.Collections

Namespace PNML
  Public Delegate Function PNMLNetElementProvider() As PNMLNetElement
  Public Delegate Function PNMLSelectionPredicate(ByVal sel As IPNMLSelectionRO) As Boolean

  Public Interface Deletable
    Sub Delete()
  End Interface

  ''' <summary>
  ''' A net: its nodes and arcs, in the order they were added.
  ''' </summary>
  Public MustInherit Class PNMLNet
    Private ReadOnly _elements As New PNMLNetElements

    Friend Sub AddElement(ByVal e As PNMLNetElement)
      _elements.Add(e)
    End Sub

    Friend Sub RemoveElement(ByVal e As PNMLNetElement)
      _elements.Remove(e)
    End Sub

    Friend Function ElementsOf(Of T As PNMLNetElement)() As IEnumerable(Of T)
      Return _elements.ToArray().OfType(Of T)()
    End Function

    ''' <summary>A new selection of every node and arc of this net.</summary>
    Public ReadOnly Property ContentAsSelection As IPNMLSelection
      Get
        Dim result As New PNMLSelection(Me)
        result.AddRange(_elements)
        Return result
      End Get
    End Property

    Public Function IsEmpty() As Boolean
      Return _elements.IsEmpty()
    End Function

    Public ReadOnly Property Nodes As PNMLNodes
      Get
        Return New PNMLNodes(ElementsOf(Of PNMLNode)())
      End Get
    End Property

    Public ReadOnly Property place As IPNMLPlacesRO
      Get
        Return Filled(Of PNMLPlace, PNMLPlaces)(ElementsOf(Of PNMLPlace)())
      End Get
    End Property

    Public ReadOnly Property trans As IPNMLTransitionsRO
      Get
        Return Filled(Of PNMLTransition, PNMLTransitions)(ElementsOf(Of PNMLTransition)())
      End Get
    End Property

    Public ReadOnly Property refPlace As PNMLReferencePlaces
      Get
        Return Filled(Of PNMLReferencePlace, PNMLReferencePlaces)(ElementsOf(Of PNMLReferencePlace)())
      End Get
    End Property

    ''' <summary>The transitions of this net and of every net nested in its pages.</summary>
    Public Function AllTransitions() As PNMLTransitions
      Dim nets As PNMLNets = CType(AllNets(), PNMLNets)
      Return Filled(Of PNMLTransition, PNMLTransitions)(nets.SelectMany(Function(n) n.ElementsOf(Of PNMLTransition)()))
    End Function

    ''' <summary>This net and every net nested below it.</summary>
    Public Function AllNets() As IPNMLNetEnumerable
      Dim result As New PNMLNets
      result.Add(Me)
      For Each page As PNMLPage In ElementsOf(Of PNMLPage)()
        For Each n As PNMLNet In page.net.AllNets()
          result.Add(n)
        Next
      Next
      Return result
    End Function

    ''' <summary>Places and reference places, the other nodes, then the arcs.</summary>
    Public ReadOnly Property NodesThenArcsWithVirtual As IPNMLNetElementEnumerable
      Get
        Return New PNMLNetElements(copyOrder(_elements.ToArray()))
      End Get
    End Property

    Private Shared Function copyOrder(ByVal elems As IEnumerable(Of PNMLNetElement)) As IEnumerable(Of PNMLNetElement)
      Return elems.OrderBy(Function(e) If(TypeOf e Is PNMLRefOrPlace, 0, If(TypeOf e Is PNMLNode, 1, 2)))
    End Function

    Public Overridable ReadOnly Property Document As PNMLDocument
      Get
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' Copies elems into this net and returns the map from each original to its copy. An arc is
    ''' copied when both its ends are; a page is copied with its content.
    ''' </summary>
    Public Function CopyFrom(ByVal elems As IPNMLNetElementEnumerable) As PNMLNetElementBijection
      Dim map As New PNMLNetElementBijection
      copyInto(elems, map)
      Return map
    End Function

    Private Sub copyInto(ByVal elems As IPNMLNetElementEnumerable, ByVal map As PNMLNetElementBijection)
      Dim items As New List(Of PNMLNetElement)
      For Each e As PNMLNetElement In elems
        items.Add(e)
      Next
      For Each e As PNMLNetElement In copyOrder(items)
        If map.Of(e) IsNot Nothing Then Continue For
        e.CopyToUsing(Me, map)
        If TypeOf e Is PNMLPage AndAlso TypeOf map.Of(e) Is PNMLPage Then
          DirectCast(map.Of(e), PNMLPage).net.copyInto(DirectCast(e, PNMLPage).net.ContentAsSelection, map)
        End If
      Next
    End Sub
  End Class

  Public Class PNMLDocument
    Inherits PNMLNet

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property Document As PNMLDocument
      Get
        Return Me
      End Get
    End Property
  End Class

  ''' <summary>The net inside a page.</summary>
  Public Class PNMLSubNet
    Inherits PNMLNet

    Private ReadOnly _page As PNMLPage

    Friend Sub New(ByVal page As PNMLPage)
      _page = page
    End Sub

    Public ReadOnly Property Container As PNMLPage
      Get
        Return _page
      End Get
    End Property

    Public Overrides ReadOnly Property Document As PNMLDocument
      Get
        If _page.Container Is Nothing Then Return Nothing
        Return _page.Container.Document
      End Get
    End Property
  End Class
End Namespace
