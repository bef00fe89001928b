' Copies a document so that every place with two or more input arcs, or two or more output arcs,
' becomes a transition, with one new place for each of its arcs. PNMLDocumentTransformed calls
' Initialize from its constructor. PNMLDocumentTransformedByElement then walks the source net,
' nodes first and then arcs, calling AddForElement on each; pages recurse into their inner nets.
' PNMLDocumentCopy holds the old-to-new map shared by its subclass. PNMLDocumentPlaceToXor briefly
' remaps a replaced place so that the base copy attaches each arc to that arc's own new place.
Imports System.Drawing
Imports PNML
Imports PNML.Collections

Namespace PNMLModifiers
  Partial Public Class PNMLPlace2Xor
    Inherits PNMLModifier
    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      Return True
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      ' Constructing the document performs the whole transformation.
      Dim doc = New PNMLDocumentPlaceToXor(sel.Net.Document)
      sel.Clear()
      sel.Add(doc.Nodes.One)
      sel.Clear()
    End Sub

    Partial Private Class PNMLDocumentCopy
      Inherits PNMLDocumentTransformedByElement
      Public Sub New(ByVal doc As PNMLDocument)
        MyBase.New(doc)
      End Sub

      Protected Overrides Sub Initialize()
        m_old2new = New PNMLNetElementBijection
      End Sub

      Protected Overrides Sub AddForElement(ByVal elem As PNMLNetElement, ByVal result As PNMLNet)
        If m_old2new Is Nothing Then m_old2new = New PNMLNetElementBijection
        If m_old2new.Domain.Contains(elem) Then Return
        elem.CopyToUsing(result, m_old2new)
        If Not m_old2new.Domain.Contains(elem) Then Return
        ' When a page is copied into a page, its inner net is copied into the new page's net using
        ' the same map.
        If TypeOf elem Is PNMLPage AndAlso TypeOf (m_old2new.Of(elem)) Is PNMLPage Then
          AddForNet(DirectCast(elem, PNMLPage).net, DirectCast(m_old2new.Of(elem), PNMLPage).net)
        End If
      End Sub
    End Class

    Partial Private Class PNMLDocumentPlaceToXor
      Inherits PNMLDocumentCopy
      Public Sub New(ByVal doc As PNMLDocument)
        MyBase.New(doc)
      End Sub

      ''' <summary>
      ''' This must run before any AddForElement call, which is why the base constructor calls
      ''' Initialize before the net is walked.
      ''' </summary>
      Protected Overrides Sub Initialize()
        MyBase.Initialize()
        _arc2place = New PNMLNetElementBijection
      End Sub

      Protected Overrides Sub AddForElement(ByVal elem As PNMLNetElement, ByVal result As PNMLNet)
        If TypeOf elem Is PNMLPlace Then
          Dim p = DirectCast(elem, PNMLPlace)
          ' AndAlso binds tighter than OrElse, so this reads as two or more inputs or two or more
          ' outputs, counting virtual arcs.
          If Not p.InputArcsWithVirtual.IsEmpty AndAlso Not p.InputArcsWithVirtual.IsSingleton _
            OrElse Not p.OutputArcsWithVirtual.IsEmpty AndAlso Not p.OutputArcsWithVirtual.IsSingleton Then
            Dim tr = New PNMLTransition(True, p.Center, PNMLNode.DefaultSize, result)
            m_old2new.SetOf(elem, tr)
            tr.Name = elem.Name
            tr.Description = elem.Description
            For Each arc As PNMLArc In p.ConnectingArcsWithVirtual
              Dim pos As Point
              If arc.sourceNode Is p Then
                ' The new place sits halfway between the place center and the arc point next to
                ' it. For example, center (100, 40) and adjacent point (140, 60) give (120, 50).
                pos = New Point(CInt((p.cX + arc.SourceAdjacentPoint.X) / 2), CInt((p.cY + arc.SourceAdjacentPoint.Y) / 2))
              Else
                pos = New Point(CInt((p.cX + arc.TargetAdjacentPoint.X) / 2), CInt((p.cY + arc.TargetAdjacentPoint.Y) / 2))
              End If
              Dim pl As New PNMLPlace(p.IsStore, p.IsCaseSensitive, pos, p.Dimension, result)
              ' Each original arc gets a new arc with the opposite flow type and the same token
              ' counts. _arc2place records which new place belongs to that original arc.
              Dim arx = New PNMLTransPlaceArc(PNMLTransPlaceArc.OppositeFullType(arc.FullType), tr, pl)
              arx.SetNrTokensConsumed(arc.NrTokensConsumed)
              arx.SetNrTokensProduced(arc.NrTokensProduced)
              _arc2place.SetOf(arc, pl)
            Next
            Return
          End If
        ElseIf TypeOf elem Is PNMLTransPlaceArc Then
          Dim arc = DirectCast(elem, PNMLTransPlaceArc)
          ' Nodes are visited before arcs, so the replaced place is already mapped to its
          ' transition here.
          If m_old2new.Domain.Contains(arc.placeNode) Then
            If TypeOf m_old2new.Of(arc.placeNode) Is PNMLTransition Then
              Dim tr = DirectCast(m_old2new.Of(arc.placeNode), PNMLTransition)
              ' Points the place at this arc's own new place only for the base copy, then restores
              ' the transition mapping for the next arc.
              m_old2new.SetOf(arc.placeNode, _arc2place.Of(arc))
              MyBase.AddForElement(arc, result)
              m_old2new.SetOf(arc.placeNode, tr)
              Return
            End If
          End If
        ElseIf TypeOf elem Is PNMLReferencePlace Then
          Dim p = DirectCast(elem, PNMLReferencePlace)
          If m_old2new.Domain.Contains(p.Ref) Then
            If TypeOf m_old2new.Of(p.Ref) Is PNMLTransition Then
              Dim tr = DirectCast(m_old2new.Of(p.Ref), PNMLTransition)
              ' A reference place to a replaced place is handled the same way, using the arc
              ' attached to the reference.
              m_old2new.SetOf(p.Ref, _arc2place.Of((p.Arc)))
              MyBase.AddForElement(p, result)
              m_old2new.SetOf(p.Ref, tr)
              Return
            End If
          End If
        End If
        MyBase.AddForElement(elem, result)
      End Sub

    End Class

    Partial Public MustInherit Class PNMLDocumentTransformed
      Inherits PNMLDocument
      Protected Sub New(ByVal doc As PNMLDocument)
        MyBase.New()
        Initialize()
      End Sub

    End Class

    Partial Public MustInherit Class PNMLDocumentTransformedByElement
      Inherits PNMLDocumentTransformed
      Protected Sub New(ByVal doc As PNMLDocument)
        MyBase.New(doc)
        AddForNet(doc, Me)
      End Sub

      Protected Sub AddForNet(ByVal net As PNMLNet, ByVal result As PNMLNet)
        For Each o In net.NodesThenArcsWithVirtual
          AddForElement(o, result)
        Next
      End Sub
    End Class

  End Class
End Namespace
