Imports PNML.Collections

Namespace PNML
  Public Module Connecting
    ''' <summary>
    ''' Whether Connect may join place and other with an arc of arcType: channel types between
    ''' channel places and processes or other channel places, store types between a store and a
    ''' process.
    ''' </summary>
    Public Function CanConnect(ByVal place As PNMLRefOrPlace, ByVal other As PNMLNode, ByVal arcType As String) As Boolean
      If place Is Nothing OrElse other Is Nothing OrElse place.Container IsNot other.Container Then Return False
      Dim isStore As Boolean = PNMLTransPlaceArc.IsStoreType(arcType)
      If Not isStore AndAlso Not PNMLTransPlaceArc.IsChannelType(arcType) Then Return False
      If TypeOf other Is PNMLRefOrPlace Then
        Return Not isStore AndAlso Not place.MyPlace.IsStore AndAlso Not DirectCast(other, PNMLRefOrPlace).MyPlace.IsStore
      End If
      If TypeOf other Is PNMLProcess Then Return isStore = place.MyPlace.IsStore
      Return False
    End Function

    ''' <summary>
    ''' Joins a and b in their net and returns a selection of what it made. A place and a
    ''' transition get one arc of arcType; a place and a page get a pin in the page and the arc to
    ''' it; two places (two processes) get a new transition (place) between them, joined to b by
    ''' arcType and to a by the opposite type.
    ''' </summary>
    Public Function Connect(ByVal a As PNMLNode, ByVal b As PNMLNode, ByVal arcType As String) As IPNMLSelection
      Dim result As New PNMLSelection(a.Container)
      connectInto(a, b, arcType, result)
      Return result
    End Function

    Private Sub connectInto(ByVal a As PNMLNode, ByVal b As PNMLNode, ByVal arcType As String, ByVal result As IPNMLSelection)
      Dim place As PNMLRefOrPlace = If(TryCast(a, PNMLRefOrPlace), TryCast(b, PNMLRefOrPlace))
      Dim process As PNMLProcess = If(TryCast(a, PNMLProcess), TryCast(b, PNMLProcess))
      If place IsNot Nothing AndAlso process IsNot Nothing Then
        If TypeOf process Is PNMLTransition Then
          result.Add(New PNMLTransPlaceArc(arcType, DirectCast(process, PNMLTransition), place))
        Else
          Dim pin As New PNMLReferencePlace(place.Center, PNMLNode.DefaultSize, place, DirectCast(process, PNMLPage).net)
          pin.Arc.setType(arcType)
          result.Add(pin.Arc)
        End If
        Return
      End If
      Dim middle As New Point((a.cX + b.cX) \ 2, (a.cY + b.cY) \ 2)
      Dim mid As PNMLNode
      If place IsNot Nothing Then
        mid = New PNMLTransition(False, middle, PNMLNode.DefaultSize, a.Container)
      Else
        mid = New PNMLPlace(False, False, middle, PNMLNode.DefaultSize, a.Container)
      End If
      result.Add(mid)
      connectInto(a, mid, PNMLTransPlaceArc.OppositeFullType(arcType), result)
      connectInto(mid, b, arcType, result)
    End Sub
  End Module

  Public Module Converting
    ''' <summary>
    ''' A place-XOR page beside t, joined to t's places: inside, one place fed by a transition
    ''' from each place t takes tokens from and feeding one into each place t puts them in; a
    ''' side without such places gets one transition with no place there. t itself stays.
    ''' </summary>
    Public Function Xor4Trans(ByVal t As PNMLTransition) As PNMLPage
      Dim page As New PNMLPage(t.Center, t.Dimension, t.Container) With {.IsPlaceXor = True, .Name = t.Name, .Description = t.Description}
      Dim inner As PNMLNet = page.net
      Dim w As Integer = PNMLNode.DefaultSize.Width
      Dim choice As New PNMLPlace(False, False, Point.Empty, PNMLNode.DefaultSize, inner)
      Dim inputs As Integer = 0
      Dim outputs As Integer = 0
      For Each arc As PNMLTransPlaceArc In t.ConnectingArcs
        Dim pin As New PNMLReferencePlace(New Point(0, 2 * w * (inputs + outputs)), PNMLNode.DefaultSize, arc.placeNode, inner)
        If arc.NrTokensConsumed > 0 Then
          Dim tIn As New PNMLTransition(False, New Point(-2 * w, 2 * w * inputs), PNMLNode.DefaultSize, inner)
          Dim taking As New PNMLTransPlaceArc("inflow", tIn, pin)
          taking.SetNrTokensConsumed(arc.NrTokensConsumed)
          join(tIn, choice, "outflow")
          inputs += 1
        End If
        If arc.NrTokensProduced > 0 Then
          Dim tOut As New PNMLTransition(False, New Point(2 * w, 2 * w * outputs), PNMLNode.DefaultSize, inner)
          join(tOut, choice, "inflow")
          Dim giving As New PNMLTransPlaceArc("outflow", tOut, pin)
          giving.SetNrTokensProduced(arc.NrTokensProduced)
          outputs += 1
        End If
        If arc.NrTokensConsumed = 0 AndAlso arc.NrTokensProduced = 0 Then pin.Arc.setType(arc.FullType)
      Next
      If inputs = 0 Then join(New PNMLTransition(False, New Point(-2 * w, 0), PNMLNode.DefaultSize, inner), choice, "outflow")
      If outputs = 0 Then join(New PNMLTransition(False, New Point(2 * w, 0), PNMLNode.DefaultSize, inner), choice, "inflow")
      Return page
    End Function

    Private Function join(ByVal t As PNMLTransition, ByVal p As PNMLRefOrPlace, ByVal arcType As String) As PNMLTransPlaceArc
      Return New PNMLTransPlaceArc(arcType, t, p)
    End Function
  End Module
End Namespace
