Imports PNML
Imports PNML.Collections
Imports PNMLUtilities.Utilities
Imports System.Drawing

Namespace PNMLModifiers

    ''' <summary>
    ''' merges in all nodes that intersect with other nodes and can be combined.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PNMLMergeNodes : Inherits PNMLModifier

        ''' <summary>
        ''' Merging is allowed only between two distinct nodes of exactly the same runtime type, so
        ''' a subclass never merges with its base type. Store and xor flags must match as well.
        ''' </summary>
        Public Shared Function CanSwallow(eater As PNMLNode, food As PNMLNode) As Boolean
            If eater Is Nothing OrElse food Is Nothing Then Return False
            If food Is eater Then Return False
            ' After this check the casts to the eater's type below cannot fail, because food has
            ' the same type.
            If food.GetType IsNot eater.GetType Then Return False
            'Places of different types cannot be combined
            If TypeOf food Is PNMLPlace AndAlso CType(food, PNMLPlace).IsStore <> CType(eater, PNMLPlace).IsStore Then Return False
            'Transitions of different types cannot be combined
            If TypeOf food Is PNMLTransition AndAlso CType(food, PNMLTransition).IsXor <> CType(eater, PNMLTransition).IsXor Then Return False
            'We never combine two comments. Each comment is unique.
            If TypeOf food Is PNMLComment Then Return False
            'We never combine in-page nodes
            If TypeOf food Is PNMLInPage Then Return False
            'We never combine pages
            If TypeOf food Is PNMLPage Then Return False

            If TypeOf eater Is PNMLReferencePlace Then
                Dim eaterR As PNMLReferencePlace = eater
                If Not TypeOf food Is PNMLRefOrPlace Then Return False
                If TypeOf food Is PNMLReferencePlace Then
                    Dim foodR As PNMLReferencePlace = food
                    ' Reference places merge only when they point to the very same referenced
                    ' object, compared by identity.
                    If eaterR.Ref IsNot foodR.Ref Then Return False
                    Return PNMLTransPlaceArc.CanCombineTypes(eaterR.ArcType, foodR.ArcType)
                Else
                    If eaterR.IsReferredTo Then Return food.ConnectingArcsWithVirtual.IsEmpty
                    Return food.ConnectingArcsWithVirtual.IsSingleton
                End If
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' The eater takes over every arc of food, and food is then deleted. Callers check
        ''' CanSwallow first.
        ''' </summary>
        Public Shared Sub Swallow(eater As PNMLNode, food As PNMLNode)
            ' Every endpoint of food's arcs is first mapped to itself, so copied arcs keep their
            ' other end.
            Dim bij As New PNMLNetElementBijection
            For Each arc As PNMLArc In food.ConnectingArcsWithVirtual
                bij.SetOf(arc.sourceNode, arc.sourceNode)
                bij.SetOf(arc.targetNode, arc.targetNode)
            Next
            ' This must come after the loop. Food is an endpoint of each of its arcs, so the loop
            ' maps it to itself, and only this later entry redirects the copies to eater.
            bij.SetOf(food, eater)
            Dim newSel = New PNMLSelection(eater.Container)
            ' A snapshot is iterated because copying adds arcs to the net during the loop.
            For Each arc As PNMLArc In food.ConnectingArcsWithVirtual.Clone
                arc.CopyToUsing(arc.Container, bij)
                Dim newArc = CType(bij.Of(arc), PNMLArc)
                ' Only copies in eater's container are merged; the others stay as copied.
                If newArc.Container Is eater.Container Then newSel.Add(newArc)
            Next
            ' As a Static local, this is one instance shared by all calls.
            Static mergeArcs As New PNMLMergeArcs
            ' The copies can now run parallel to arcs eater already had, and merging combines
            ' them.
            mergeArcs.Apply(newSel)
            ' Food is deleted last, after all its arcs were read and copied.
            food.Delete()
        End Sub

        ''' <summary>
        ''' Arguments are passed as (outside node, selected node), so the node outside the selection
        ''' is the one kept and the selected node is merged into it.
        ''' </summary>
        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            Dim objs = sel.Nodes
            Dim otherObjs = sel.Net.ContentAsSelection.Except(sel).Nodes
            For Each food As PNMLNode In otherObjs
                For Each eater As PNMLNode In objs
                    If food.Bounds.IntersectsWith(eater.Bounds) AndAlso _
                        CanSwallow(food, eater) Then Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>
        ''' For each overlapping mergeable pair, the selected node is merged into the unselected
        ''' one, which then replaces it in the selection.
        ''' </summary>
        Protected Overrides Sub apply(sel As IPNMLSelection)
            Dim objs = sel.Nodes
            Dim otherObjs = sel.Net.ContentAsSelection.Except(sel).Nodes
            For Each food As PNMLNode In otherObjs
                For Each eater As PNMLNode In objs
                    If sel.Contains(eater) AndAlso food.Bounds.IntersectsWith(eater.Bounds) AndAlso _
                        CanSwallow(food, eater) Then
                        ' These are the neighbours reached through selected arcs, so those arcs
                        ' can be selected again on the survivor.
                        Dim theirNeighbors As New PNMLNodes
                        For Each theirArc As PNMLArc In eater.ConnectingArcsWithVirtual
                            If sel.Contains(theirArc) Then
                                theirNeighbors.Add(theirArc.sourceNode)
                                theirNeighbors.Add(theirArc.targetNode)
                            End If
                        Next
                        ' The merged node disappears, so it must not count as a neighbour.
                        theirNeighbors.Remove(eater)

                        ' It is removed from the selection before Swallow deletes it.
                        sel.Remove(eater)
                        Swallow(food, eater)
                        sel.Add(food)
                        ' This selects again the survivor's arcs that lead to a former neighbour,
                        ' so arcs selected before the merge stay selected.
                        For Each arc As PNMLArc In food.ConnectingArcsWithVirtual
                            If theirNeighbors.Contains(arc.sourceNode) OrElse _
                                theirNeighbors.Contains(arc.targetNode) Then
                                sel.Add(arc)
                            End If
                        Next
                    End If
                Next
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Selects all objects in the net
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PNMLSelectAll : Inherits PNMLModifier

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            ' Applies only while some element of the net is still unselected.
            Return Not sel.Net.ContentAsSelection.Except(sel).IsEmpty
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            sel.AddRange(sel.Net.ContentAsSelection)
        End Sub

    End Class

    ''' <summary>
    ''' Adds all arcs that would connect the selected nodes. 
    ''' </summary>
    Public Class PNMLAddArcsBetween : Inherits PNMLModifier

        ''' <summary>
        ''' Applies when a selected node has an unselected arc whose other end is selected too;
        ''' self-loops are skipped. Reaching the end returns False.
        ''' </summary>
        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            For Each node As PNMLNode In sel.Nodes
                For Each arc As PNMLArc In node.ConnectingArcs
                    For Each neighb As PNMLNode In {arc.sourceNode, arc.targetNode}
                        If node Is neighb Then Continue For
                        If Not sel.Contains(neighb) OrElse sel.Contains(arc) Then Continue For
                        Return True
                    Next
                Next
            Next
        End Function

        ''' <summary>
        ''' Only those arcs are added; no node is selected.
        ''' </summary>
        Protected Overrides Sub apply(sel As IPNMLSelection)
            For Each node As PNMLNode In sel.Nodes
                For Each arc As PNMLArc In node.ConnectingArcs
                    For Each neighb As PNMLNode In {arc.sourceNode, arc.targetNode}
                        If node Is neighb Then Continue For
                        If Not sel.Contains(neighb) Then Continue For
                        sel.Add(arc)
                    Next
                Next
            Next
        End Sub

    End Class

    ''' <summary>
    ''' when applied to a selection, controls for the presence of bi- and/or opposite-flows. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PNMLBiflowControlModifier : Inherits PNMLModifier

        Private ReadOnly _bi2oppositeModifier As New PNMLBiflowToOppositeModifier
        Private ReadOnly _opposite2biModifier As New PNMLCombineToBiflow

        Public Property BiflowsAllowed As Boolean = True
        Public Property OppositeFlowsAllowed As Boolean = True

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            ' With both kinds allowed there is nothing to convert. With both disallowed no branch
            ' matches and the function returns False.
            If BiflowsAllowed AndAlso OppositeFlowsAllowed Then Return False
            If Not BiflowsAllowed AndAlso OppositeFlowsAllowed Then Return _bi2oppositeModifier.Applies(sel)
            If BiflowsAllowed AndAlso Not OppositeFlowsAllowed Then Return _opposite2biModifier.Applies(sel)
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            If BiflowsAllowed AndAlso OppositeFlowsAllowed Then Return
            ' Whenever biflows are disallowed they are split, whatever OppositeFlowsAllowed says.
            If Not BiflowsAllowed Then
                _bi2oppositeModifier.Apply(sel)
            Else
                _opposite2biModifier.Apply(sel)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' replace a biflow by two separate flows â“žâ’¾ and â’¾â“ž. 
    ''' </summary>
    Public Class PNMLBiflowToOppositeModifier : Inherits PNMLModifier

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            For Each elem As PNMLNetElement In sel
                If TypeOf elem Is PNMLTransPlaceArc AndAlso _
                    DirectCast(elem, PNMLTransPlaceArc).FullType = "biflow" Then Return True
            Next
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            ' Iterates a clone because new arcs are added to sel inside the loop.
            For Each elem As PNMLNetElement In sel.Clone()
                If TypeOf elem Is PNMLTransPlaceArc Then
                    Dim arc = DirectCast(elem, PNMLTransPlaceArc)
                    If arc.FullType = "biflow" Then
                        sel.Add(splitArc(arc))
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' The new inflow arc takes over the consumed tokens and the original keeps only its
        ''' produced tokens. The count must be read before it is zeroed.
        ''' </summary>
        Private Shared Function splitArc(arc As PNMLTransPlaceArc) As PNMLTransPlaceArc
            Dim newArc = New PNMLTransPlaceArc("inflow", arc.transNode, arc.placeNode)
            newArc.Name = arc.Name
            newArc.Description = arc.Description
            ' Cloned so the two arcs do not share one list of support points.
            newArc.SupportPoints = arc.SupportPoints.Clone
            newArc.SetNrTokensConsumed(arc.NrTokensConsumed)
            arc.SetNrTokensConsumed(0)
            Return newArc
        End Function

    End Class

    ''' <summary>
    ''' when applied to a selection combines any opposite arcs into biflos. 
    ''' </summary>
    Public Class PNMLCombineToBiflow : Inherits PNMLModifier

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            ' Maps each transition and place to the first selected arc seen between them. Later
            ' arcs between the two are compared only with that first arc.
            Dim firstArc As New Dictionary(Of Object, PNMLTransPlaceArc)
            For Each elem As PNMLNetElement In sel.Clone()
                If TypeOf elem Is PNMLTransPlaceArc Then
                    Dim arc = DirectCast(elem, PNMLTransPlaceArc)
                    Dim ends = Tuple.Create(arc.transNode, arc.placeNode)
                    If Not firstArc.ContainsKey(ends) Then
                        firstArc(ends) = arc
                    Else
                        Dim arc0 = firstArc(ends)
                        If canSwallow(arc0, arc) Then Return True
                    End If
                End If
            Next
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            Dim firstArc As New Dictionary(Of Object, PNMLTransPlaceArc)
            For Each elem As PNMLNetElement In sel.Clone()
                If TypeOf elem Is PNMLTransPlaceArc Then
                    Dim arc = DirectCast(elem, PNMLTransPlaceArc)
                    Dim ends = Tuple.Create(arc.transNode, arc.placeNode)
                    If Not firstArc.ContainsKey(ends) Then
                        firstArc(ends) = arc
                    Else
                        Dim arc0 = firstArc(ends)
                        If canSwallow(arc0, arc) Then
                            ' Removed from sel before swallow deletes it.
                            sel.Remove(arc)
                            swallow(arc0, arc)
                        End If
                    End If
                End If
            Next
        End Sub

        Private Shared Function canSwallow(arc1 As PNMLTransPlaceArc, arc2 As PNMLTransPlaceArc) As Boolean
            If arc2 Is Nothing Then Return False
            If arc2 Is arc1 Then Return False
            Return arc2.transNode Is arc1.transNode AndAlso arc2.placeNode Is arc1.placeNode AndAlso PNMLTransPlaceArc.CanCombineTypes(arc2.FullType, arc1.FullType)
        End Function

        ''' <summary>
        ''' Token counts add up, e.g. consumed 1 and 2 give 3, and the combined type replaces arc1's
        ''' type. The support points of arc2 are used only when arc1 has none.
        ''' </summary>
        Private Shared Sub swallow(arc1 As PNMLTransPlaceArc, arc2 As PNMLTransPlaceArc)
            If Not canSwallow(arc1, arc2) Then Return
            arc1.SetNrTokensConsumed(arc1.NrTokensConsumed + arc2.NrTokensConsumed)
            arc1.SetNrTokensProduced(arc1.NrTokensProduced + arc2.NrTokensProduced)
            arc1.SetFullType(PNMLTransPlaceArc.CombinedTypes(arc2.FullType, arc1.FullType))
            If arc1.SupportPoints.Count = 0 Then arc1.SupportPoints = arc2.SupportPoints.Clone
            arc2.Delete()
        End Sub

    End Class

    ''' <summary>
    ''' duplicates the given selection
    ''' </summary>
    Public Class PNMLDuplicate : Inherits PNMLModifier

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            Return Not sel.Nodes.IsEmpty
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            ' CopyFrom returns the mapping from each original element to its copy.
            Dim old2New As PNMLNetElementBijection = sel.Net.CopyFrom(sel)
            ' A snapshot of the originals is taken before copies are added, so RemoveRange below
            ' removes exactly them.
            Dim oldSelection = sel.Clone
            For Each oldElem As PNMLNetElement In oldSelection
                sel.Add(old2New.Of(oldElem))
            Next
            sel.RemoveRange(oldSelection)
        End Sub

    End Class

    ''' <summary>
    ''' connects two randomly chosen intermediate places of the selection
    ''' </summary>
    Public Class PNMLIntermediatePlaceConnector : Inherits PNMLModifier

        ''' <summary>
        ''' Intermediate places are non-store places with at least one input and one output arc.
        ''' </summary>
        Private Shared Function intermediates(sel As IPNMLSelectionRO) As IPNMLPlacesRO
            Dim result As New PNMLPlaces
            For Each p In sel.Places
                If p.IsStore Then Continue For
                If p.InputArcs.IsEmpty Then Continue For
                If p.OutputArcs.IsEmpty Then Continue For
                result.Add(p)
            Next
            Return result
        End Function

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            Return Not intermediates(sel).IsEmpty
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            ' Both picks draw separately from the same set, so nothing here keeps p1 and p2
            ' distinct.
            Dim p1 = intermediates(sel).Any(rndGen)
            Dim p2 = intermediates(sel).Any(rndGen)
            sel.Add(p1)
            sel.Add(p2)
            Dim t = Connecting.Connect(p1, p2, "inflow").Arcs.One
            sel.Add(t)
        End Sub

    End Class

    Public Class PNMLDorbedorWorkflowGenerator : Inherits PNMLWeightedRandomModifier

        ''' <summary>An effort to simulate an existing workflow generator</summary>
        ''' <remarks>6/7/2009
        ''' First two nodes, intermediate place connector, transition interjection.
        ''' A place is couldn't be treated the same as a transition node (even though all three are PNMLNode).
        ''' Since places do not impose a split or join, it would be very hard to avoid a deadlock.
        ''' Transitions don't impose splits and joins either, but are simpler to start with.
        ''' </remarks>
        Sub New()
            ' Combines building an initial workflow with a token, interjecting transitions and
            ' connecting intermediate places.
            MyBase.New({New PNMLInitialModifier(New PNMLTrivialPWorkflowWithToken),
                    New PNMLTransitionInterjection,
                     New PNMLIntermediatePlaceConnector})
        End Sub

    End Class

    ''' <summary>
    ''' replaces a place with an and-split and an and-join, and in-between a xor-split and a xor-join
    ''' </summary>
    ''' <remarks>In a nice spot ** in and three output arcs. all arcs source/destination can be isolated:
    ''' â’¶â“žâ“â“£â“£ = and, and, xor, xor, and
    ''' The and-arcs also should not have any tokens
    ''' It would be nice if connecting elements could be concentrated by disconnection/reconnection.
    ''' For that every arc should have 2 support points. Also we would want a connect place based on arc, node and delta point, and
    ''' a connect for nodes that would use these. Likewise in a (position) neighborhood, placing an item in the center would really make life much easier...
    ''' </remarks>
    Public Class PNMLPlace2Xor : Inherits PNMLModifier

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            Return True
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            ' The transformation covers the whole document of the net, not only the selection.
            Dim doc As PNMLDocument = New PNMLDocumentPlaceToXor(sel.Net.Document)
            sel.Clear()
            sel.Add(doc.Nodes.One)
            sel.Clear()
        End Sub

        MustInherit Class PNMLDocumentTransformed : Inherits PNMLDocument

            ''' <summary>
            ''' Initialize runs inside the base constructor, before derived constructors and derived
            ''' field initializers, so overrides must create any state they need themselves.
            ''' </summary>
            Protected Sub New(doc As PNMLDocument)
                Initialize()
            End Sub

            Protected MustOverride Sub Initialize()

        End Class

        MustInherit Class PNMLDocumentTransformedByElement : Inherits PNMLDocumentTransformed

            Protected Sub New(doc As PNMLDocument)
                MyBase.New(doc)
                ' Runs after Initialize, so the mapping set up there already exists.
                AddForNet(doc, Me)
            End Sub

            Protected Sub AddForNet(net As PNMLNet, result As PNMLNet)
                ' Nodes come first so that arc endpoints already have copies when arcs are copied.
                For Each elem In net.NodesThenArcsWithVirtual 'first nodes, then arcs
                    AddForElement(elem, result)
                Next
            End Sub

            Protected MustOverride Sub AddForElement(elem As PNMLNetElement, result As PNMLNet)

        End Class

        Private Class PNMLDocumentCopy : Inherits PNMLDocumentTransformedByElement

            Sub New(doc As PNMLDocument)
                MyBase.New(doc)
            End Sub

            Protected Overrides Sub Initialize()
                m_old2new = New PNMLNetElementBijection
            End Sub

            Protected Overrides Sub AddForElement(elem As PNMLNetElement, result As PNMLNet)
                'map to each other if forthcoming
                If m_old2new Is Nothing Then
                    m_old2new = New PNMLNetElementBijection
                End If
                ' Each element is copied at most once.
                If m_old2new.Domain.Contains(elem) Then Return 'already done this one
                'copy element
                elem.CopyToUsing(result, m_old2new)
                ' CopyToUsing may add no mapping, and only mapped pages have their inner net
                ' copied.
                If m_old2new.Domain.Contains(elem) Then
                    'there is a mapping. Dot it for children too
                    If TypeOf elem Is PNMLPage AndAlso TypeOf m_old2new.Of(elem) Is PNMLPage Then
                        Dim oldLoc As PNMLPage = elem
                        Dim newLoc As PNMLPage = m_old2new.Of(elem)
                        AddForNet(oldLoc.net, newLoc.net)
                    End If
                End If
            End Sub


        End Class

        Private Class PNMLDocumentPlaceToXor : Inherits PNMLDocumentCopy

            Sub New(doc As PNMLDocument)
                MyBase.New(doc)
            End Sub

            Private _arc2place As PNMLNetElementBijection

            Protected Overrides Sub Initialize()
                MyBase.Initialize()
                _arc2place = New PNMLNetElementBijection
            End Sub

            ''' <summary>
            ''' Places with at most one input and at most one output arc are copied.
            ''' In general, replace all places with and-node, add an output arc mirroring each input arc,
            ''' and an input arc for each output arc in which the place is replaced by an inbetween place.
            ''' </summary>
            Protected Overrides Sub AddForElement(elem As PNMLNetElement, result As PNMLNet)
                If TypeOf elem Is PNMLPlace Then
                    Dim oldPlace = CType(elem, PNMLPlace)
                    ' A place with at most one input and at most one output arc is copied
                    ' unchanged.
                    If (oldPlace.InputArcsWithVirtual.IsEmpty OrElse oldPlace.InputArcsWithVirtual.IsSingleton) AndAlso _
                        (oldPlace.OutputArcsWithVirtual.IsEmpty OrElse oldPlace.OutputArcsWithVirtual.IsSingleton) Then
                        'simple places are copied
                    Else
                        'don't copy original place. We want to replace it by an and-node
                        Dim newAnd As New PNMLTransition(True, oldPlace.Center, PNMLNode.DefaultSize, result)
                        ' The original place now maps to the new transition and is never copied
                        ' itself.
                        Me.m_old2new.SetOf(elem, newAnd)
                        newAnd.Name = oldPlace.Name
                        newAnd.Description = oldPlace.Description
                        For Each arc As PNMLArc In oldPlace.ConnectingArcsWithVirtual
                            Dim pos As Point
                            If arc.sourceNode Is oldPlace Then
                                ' The in-between place sits halfway between the place centre and
                                ' the arc point next to it: centre (100,50) and point (140,90)
                                ' give (120,70). The Double results convert to Integer with
                                ' round-half-to-even, so 120.5 becomes 120.
                                pos = New Point((oldPlace.cX + arc.SourceAdjacentPoint.X) / 2, (oldPlace.cY + arc.SourceAdjacentPoint.Y) / 2)
                            Else
                                pos = New Point((oldPlace.cX + arc.TargetAdjacentPoint.X) / 2, (oldPlace.cY + arc.TargetAdjacentPoint.Y) / 2)
                            End If
                            Dim newPlace = New PNMLPlace(oldPlace.IsStore, oldPlace.IsCaseSensitive, pos, oldPlace.Dimension, result)
                            'add arc replacing outflow in newAnd by inflow into newPlace
                            Dim newArc = New PNMLTransPlaceArc(PNMLTransPlaceArc.OppositeFullType(arc.FullType), newAnd, newPlace)
                            newArc.SetNrTokensConsumed(arc.NrTokensConsumed)
                            newArc.SetNrTokensProduced(arc.NrTokensProduced)
                            ' Records which in-between place stands for this arc, for use when the
                            ' arc itself is copied.
                            _arc2place.SetOf(arc, newPlace)
                        Next
                        ' Skips the base copy so the original place is not duplicated.
                        Return
                    End If
                ElseIf TypeOf elem Is PNMLTransPlaceArc Then
                    'map original place to the inbetween place, add arc, then map original place to newAnd again
                    Dim oldArc As PNMLTransPlaceArc = elem
                    ' For an arc of a replaced place, the place maps to the arc's in-between place
                    ' only while the arc is copied, then back to the transition. Later arcs and
                    ' reference places rely on finding the transition here.
                    If m_old2new.Domain.Contains(oldArc.placeNode) AndAlso TypeOf m_old2new.Of(oldArc.placeNode) Is PNMLTransition Then
                        Dim newAnd As PNMLTransition = DirectCast(m_old2new.Of(oldArc.placeNode), PNMLTransition)
                        m_old2new.SetOf(oldArc.placeNode, _arc2place.Of(oldArc))
                        MyBase.AddForElement(elem, result)
                        m_old2new.SetOf(oldArc.placeNode, newAnd)
                        Return
                    End If
                ElseIf TypeOf elem Is PNMLReferencePlace Then
                    Dim oldRef As PNMLReferencePlace = elem
                    If m_old2new.Domain.Contains(oldRef.Ref) AndAlso TypeOf m_old2new.Of(oldRef.Ref) Is PNMLTransition Then
                        Dim newAnd As PNMLTransition = DirectCast(m_old2new.Of(oldRef.Ref), PNMLTransition)
                        ' Same temporary remapping, keyed by the reference place's arc.
                        m_old2new.SetOf(oldRef.Ref, _arc2place.Of(oldRef.Arc))
                        MyBase.AddForElement(elem, result)
                        m_old2new.SetOf(oldRef.Ref, newAnd)
                        Return
                    End If
                End If
                'If we get here, copy.
                MyBase.AddForElement(elem, result)
            End Sub

        End Class

    End Class

End Namespace
