Imports PNML
Imports PNML.Common
Imports PNML.Collections
Imports PNML.Collections.Common
Imports PNML.Connecting
Imports PNML.DrawingLayout.Common

Namespace PNMLModifiers
Public Class PNMLMergeNodes
	Inherits PNMLModifier
	Protected Overrides Default ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
		Get
			' nodes outside the sel swallow the nodes in the sel they intersect with
			Dim edible As IPNMLNodesRO = sel.Nodes
			' The candidates are nodes outside the selection. The check is true as soon as one
			' overlapping pair passes CanSwallow.
			Dim eachFood As IPNMLNodesRO = sel.Net.ContentAsSelection.Except(sel).Nodes
			For Each food As PNMLNode In eachFood
				For Each eater As PNMLNode In edible
					If food.Bounds.IntersectsWith(eater.Bounds) Then
						If CanSwallow(food, eater) Then Return True
					End If
				Next
			Next
		End Get
	End Property
	''' <summary>
	''' Food can be swallowed only if it has the same runtime type as eater. A place must match the
	''' store flag and a transition must match the xor flag. Comments and pages are never swallowed.
	''' </summary>
	Public Shared ReadOnly Property CanSwallow(ByVal eater As PNMLNode, ByVal food As PNMLNode) As Boolean
		Get
			If eater Is Nothing OrElse food Is Nothing Then Return False
			If food Is eater Then Return False
			' The types are equal past this point, so the casts of eater below cannot fail.
			If food.GetType IsNot eater.GetType Then Return False

			If TypeOf food Is PNMLPlace _
			AndAlso DirectCast(food, PNMLPlace).IsStore <> DirectCast(eater, PNMLPlace).IsStore Then Return False
			If TypeOf food Is PNMLTransition _
			AndAlso DirectCast(food, PNMLTransition).IsXor <> DirectCast(eater, PNMLTransition).IsXor Then Return False
			If TypeOf food Is PNMLComment Then Return False 'comments cannot be swallowed
			If TypeOf food Is PNMLInPage Then Return False 'pages cannot be swallowed
			If TypeOf food Is PNMLPage Then Return False 'pages cannot be swallowed

			' A reference place as eater accepts only a ref or a place. Two refs also need the
			' same Ref and arc types that can be combined.
			If TypeOf eater Is PNMLReferencePlace Then
				Dim eaterP As PNMLReferencePlace = DirectCast(eater, PNMLReferencePlace)
				If Not TypeOf food Is PNMLRefOrPlace Then Return False
				If TypeOf food Is PNMLReferencePlace Then
					'merge refs only if non-conflicting
					Dim foodP As PNMLReferencePlace = DirectCast(food, PNMLReferencePlace)
					If eaterP.Ref IsNot foodP.Ref Then Return False
					Return PNMLTransPlaceArc.CanCombineTypes(eaterP.ArcType, foodP.ArcType)
				End If
				'eater is ref and food is a normal place: if the former is refed the latter must have no arc, otherwise exactly one
				If eaterP.IsReferredTo Then
					Return food.ConnectingArcsWithVirtual.IsEmpty
				Else
					Return food.ConnectingArcsWithVirtual.IsSingleton
				End If
			End If
			Return True
		End Get
	End Property
	''' <summary>
	''' Copies every arc of food onto eater, merges the resulting parallel arcs, then deletes food.
	''' </summary>
	Public Shared Sub Swallow(ByVal eater As PNML.PNMLNode, ByVal food As PNML.PNMLNode)
		' Each arc end maps to itself, so CopyToUsing reuses the existing neighbours; only food is
		' redirected to eater.
		Dim eaterMap As New PNMLNetElementBijection
		For Each FoodArc As PNMLArc In food.ConnectingArcsWithVirtual
			eaterMap.Of(FoodArc.sourceNode) = FoodArc.sourceNode
			eaterMap.Of(FoodArc.targetNode) = FoodArc.targetNode
		Next
		eaterMap.Of(food) = eater

		Dim newArcs As New PNMLSelection(eater.Container)
		' Loops over a clone, so the arc set is fixed before the copies are made.
		For Each OldArc As PNMLArc In food.ConnectingArcsWithVirtual.Clone
			OldArc.CopyToUsing(OldArc.Container, eaterMap)
			Dim newArc As PNMLArc = DirectCast(eaterMap.Of(OldArc), PNMLArc)
			' Only copies that land in eater's container take part in the merge.
			If newArc.Container Is eater.Container Then newArcs.Add(newArc)
		Next

		' Static, so all calls share one PNMLMergeArcs instance.
		Static MergeArcsModifier As New PNMLMergeArcs
		MergeArcsModifier.Apply(newArcs)
		'1 tr x -> p y ; 1 tr x -> p z ;
		'-> 2 tr x -> p y ; p z

		food.Delete()
	End Sub
	''' <summary>
	''' Here the outside node (food) swallows the selected node (eater). The selection then holds
	''' food instead of eater, plus the rebuilt arcs.
	''' </summary>
	Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
		' nodes outside the sel swallow the nodes in the sel they intersect with
		Dim edible As IPNMLNodesRO = sel.Nodes
		Dim eachFood As IPNMLNodesRO = sel.Net.ContentAsSelection.Except(sel).Nodes
		For Each food As PNMLNode In eachFood
			For Each eater As PNMLNode In edible
				If sel.Contains(eater) AndAlso food.Bounds.IntersectsWith(eater.Bounds) Then
					If CanSwallow(food, eater) Then
						' These are the neighbours reached from eater through selected arcs. After
						' the merge, they pick out which of food's arcs to select.
						Dim oldNeighbors As PNMLNodes = New PNMLNodes
						For Each FoodArc As PNMLArc In eater.ConnectingArcsWithVirtual
							If sel.Contains(FoodArc) Then
								oldNeighbors.Add(FoodArc.sourceNode)
								oldNeighbors.Add(FoodArc.targetNode)
							End If
						Next
						oldNeighbors.Remove(eater)
						' Taken out of sel before Swallow deletes it.
						sel.Remove(eater)

						Swallow(food, eater)

						sel.Add(food)

						' + the new arcs
						For Each NewArc As PNMLArc In food.ConnectingArcsWithVirtual
							If oldNeighbors.Contains(NewArc.sourceNode) OrElse oldNeighbors.Contains(NewArc.targetNode) Then
								sel.Add(NewArc)
							End If
						Next
					End If
				End If
			Next
		Next
	End Sub
End Class

Public Class PNMLSelectAll
	Inherits PNMLModifier
	'simple: anything added not yet selected applies for selection
	Protected Overrides Default ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
		Get
			' True while the net holds anything not yet selected.
			Return Not (sel.Net.ContentAsSelection.Except(sel).IsEmpty)
		End Get
	End Property
	Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
		sel.AddRange(sel.Net.ContentAsSelection)
	End Sub
End Class


Public Class PNMLAddArcsBetween
	Inherits PNMLModifier
	''' <summary>
	''' if nodes within the sel have unselected arcs that have the other end in the selection too.
	''' </summary>
	Protected Overrides Default ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
		Get
			For Each Node As PNMLNode In sel.Nodes
				For Each NE As PNMLArc In Node.ConnectingArcs
					For Each EachEnd As PNMLNode In {NE.sourceNode, NE.targetNode}
						' The node's own end of the arc is skipped, so self-loops never count.
						If Node Is EachEnd Then Continue For
						If Not sel.Contains(EachEnd) OrElse sel.Contains(NE) Then Continue For
						Return True
					Next
				Next
			Next
		End Get
	End Property
	''' <summary>
	''' adds the arcs of nodes within the sel that have the other end in the selection too.
	''' </summary>
	Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
		For Each Node As PNMLNode In sel.Nodes
			For Each NE As PNMLArc In Node.ConnectingArcs
				For Each EachEnd As PNMLNode In {NE.sourceNode, NE.targetNode}
					If Node Is EachEnd Then Continue For
					If Not sel.Contains(EachEnd) Then Continue For
					' Only the arc is added; its far end is selected already.
					sel.Add(NE)
				Next
			Next
		Next
	End Sub

End Class

End Namespace
