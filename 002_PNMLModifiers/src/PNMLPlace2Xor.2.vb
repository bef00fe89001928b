' Rewrites a document so that each place with more than one input or more than one output arc
' becomes an Xor transition. One new place is created per former arc around it. The whole copy is
' built while PNMLDocumentPlaceToXor is constructed: the base constructor calls Initialize, then
' every element, nodes before arcs, goes through AddForElement. AddForElement records old-to-new
' elements in m_old2new and recurses into pages. Nodes must come first because each arc reads its
' place's replacement and _arc2place.
Imports PNML
Imports PNML.Collections
Imports System.Drawing
Imports PNML.Connecting

Namespace PNMLModifiers
Public Class PNMLPlace2Xor
	Inherits PNMLModifier

	Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
		Return True
	End Function

	Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
		Dim newdoc As PNMLDocument = New PNMLDocumentPlaceToXor(sel.Net.Document)
		sel.Clear()
		sel.Add(newdoc.Nodes.One)
		sel.Clear()
	End Sub
	Public MustInherit Class PNMLDocumentTransformed
		Inherits PNMLDocument
		Protected Sub New(ByVal doc As PNMLDocument)
			MyBase.New()
			Initialize()
		End Sub
		Protected MustOverride Sub Initialize()
		Protected MustOverride Sub AddForElement(ByVal elem As PNMLNetElement, ByVal result As PNMLNet)
	End Class

	Public MustInherit Class PNMLDocumentTransformedByElement
		Inherits PNMLDocumentTransformed
		Protected Sub New(ByVal doc As PNMLDocument)
			MyBase.New(doc)
			AddForNet(doc, Me)
		End Sub
		Protected Sub AddForNet(ByVal net As PNMLNet, ByVal result As PNMLNet)
			For Each elem As PNMLNetElement In net.NodesThenArcsWithVirtual
				Me.AddForElement(elem, result)
			Next
		End Sub
	End Class

	Private Class PNMLDocumentCopy
		Inherits PNMLDocumentTransformedByElement
		Public Sub New(ByVal doc As PNMLDocument)
			MyBase.New(doc)
		End Sub
		Protected m_old2new As PNMLNetElementBijection
		Protected Overrides Sub Initialize()
			m_old2new = New PNMLNetElementBijection
		End Sub

		Protected Overrides Sub AddForElement(ByVal elem As PNMLNetElement, ByVal result As PNMLNet)
			If m_old2new Is Nothing Then m_old2new = New PNMLNetElementBijection
			' An element that is already mapped is not copied a second time.
			If m_old2new.Domain.Contains(elem) Then Exit Sub
			elem.CopyToUsing(result, m_old2new)
			' CopyToUsing records a mapping only when it copied the element.
			If Not m_old2new.Domain.Contains(elem) Then Exit Sub 'noncopiable element
			If TypeOf elem Is PNMLPage AndAlso TypeOf m_old2new.Of(elem) Is PNMLPage Then
				AddForNet(DirectCast(elem, PNMLPage).net, DirectCast(m_old2new.Of(elem), PNMLPage).net)
			End If
		End Sub
	End Class

	Private Class PNMLDocumentPlaceToXor
		Inherits PNMLDocumentCopy
		Public Sub New(ByVal doc As PNMLDocument)
			MyBase.New(doc)
		End Sub
		Private _arc2place As PNMLNetElementBijection
		Protected Overrides Sub Initialize()
			MyBase.Initialize()
			_arc2place = New PNMLNetElementBijection
		End Sub

		Protected Overrides Sub AddForElement(ByVal elem As PNMLNetElement, ByVal result As PNMLNet)
			If TypeOf elem Is PNMLPlace Then
				Dim pL As PNMLPlace = DirectCast(elem, PNMLPlace)
				' Virtual arcs are counted. For example, a place with one input and two outputs is
				' converted.
				If (pL.InputArcsWithVirtual.IsEmpty OrElse pL.InputArcsWithVirtual.IsSingleton) _
				 AndAlso (pL.OutputArcsWithVirtual.IsEmpty OrElse pL.OutputArcsWithVirtual.IsSingleton) Then
					'places with at most one input and one output arc are copied as they are
				Else
					'translate the place as a transition, translate arcs to place in the opposite direction
					Dim [Xor] As New PNMLTransition(True, pL.Center, PNMLNode.DefaultSize, result)
					m_old2new.Of(elem) = [Xor]
					[Xor].Name = pL.Name
					[Xor].Description = pL.Description
					Dim arcmiddlepoint As Point
					Dim newplace As PNMLPlace
					Dim arc4XorPlace As PNMLTransPlaceArc
					For Each arc As PNMLArc In pL.ConnectingArcsWithVirtual
						If arc.sourceNode Is pL Then
							' Each new place sits midway between the place centre and the arc's
							' point next to the place. For example, centre (100,40) and point
							' (60,20) give (80,30); Convert.ToInt32 rounds halves to even.
							arcmiddlepoint = New Point( _
							Convert.ToInt32((pL.cX + arc.SourceAdjacentPoint.X) / 2), _
							Convert.ToInt32((pL.cY + arc.SourceAdjacentPoint.Y) / 2))
						Else
							arcmiddlepoint = New Point( _
							Convert.ToInt32((pL.cX + arc.TargetAdjacentPoint.X) / 2), _
							Convert.ToInt32((pL.cY + arc.TargetAdjacentPoint.Y) / 2))
						End If
						newplace = New PNMLPlace(pL.IsStore, pL.IsCaseSensitive, arcmiddlepoint, pL.Dimension, result)
						' The new arc runs the opposite way and swaps the consumed and produced
						' counts, because the Xor stands where the place stood.
						arc4XorPlace = New PNMLTransPlaceArc(PNMLTransPlaceArc.OppositeFullType(arc.FullType), [Xor], newplace)
						arc4XorPlace.SetNrTokensConsumed(arc.NrTokensProduced)
						arc4XorPlace.SetNrTokensProduced(arc.NrTokensConsumed)
						_arc2place.Of(arc) = newplace
					Next
					' Skipping the base copy leaves the place mapped to the Xor.
					Exit Sub
				End If
			ElseIf TypeOf elem Is PNMLTransPlaceArc Then
				Dim pA As PNMLTransPlaceArc = DirectCast(elem, PNMLTransPlaceArc)
				If m_old2new.Domain.Contains(pA.placeNode) _
				 AndAlso TypeOf m_old2new.Of(pA.placeNode) Is PNMLTransition Then
					Dim oldt As PNMLTransition = DirectCast(m_old2new.Of(pA.placeNode), PNMLTransition)
					' The place maps to this arc's new place only during the base copy, so the
					' copied arc joins its transition to that place. The Xor mapping is then
					' restored for the remaining arcs.
					m_old2new.Of(pA.placeNode) = _arc2place.Of(pA)
					MyBase.AddForElement(pA, result)
					m_old2new.Of(pA.placeNode) = oldt
					Exit Sub
				End If
			ElseIf TypeOf elem Is PNMLReferencePlace Then
				Dim ref As PNMLReferencePlace = DirectCast(elem, PNMLReferencePlace)
				If m_old2new.Domain.Contains(ref.Ref) _
				 AndAlso TypeOf m_old2new.Of(ref.Ref) Is PNMLTransition Then
					Dim oldt As PNMLTransition = DirectCast(m_old2new.Of(ref.Ref), PNMLTransition)
					' Applies the same temporary remapping to a reference place whose referenced
					' place became an Xor.
					m_old2new.Of(ref.Ref) = _arc2place.Of(ref.Arc)
					MyBase.AddForElement(ref, result)
					m_old2new.Of(ref.Ref) = oldt
					Exit Sub
				End If
			End If
			MyBase.AddForElement(elem, result)
		End Sub
	End Class

End Class
End Namespace
