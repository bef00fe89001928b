Imports PNML
Imports PNML.Collections
Imports PNML.Converting

Imports Uniform01Gen = PNMLUtilities.Uniform01RandomGenerator
Imports Rand = PNMLUtilities.IUniform01RandomGenerator

Imports Modifiers=PNMLModifiers.Collections
Imports Prop = PNMLProperties

Namespace PNMLModifiers

	Public MustInherit Class PNMLModifier
        Implements IPNMLModifier

        ''' <summary>
        ''' One generator is shared by every modifier instance, so all random choices draw from the
        ''' same sequence.
        ''' </summary>
        Private Shared ReadOnly _rndGen As Rand = New Uniform01Gen()

        ''' <summary>
        ''' the random number generator
        ''' </summary>
        Protected Shared ReadOnly Property rndGen As Rand
            Get
                Return _rndGen
            End Get
        End Property


        ''' <summary>
        ''' apply works on the clone from sel.Clone, and that clone is what is returned.
        ''' </summary>
        Protected Function Execute(sel As IPNMLSelectionRO) _
            As IPNMLSelection Implements IPNMLModifier.Execute

            Dim lChanged = sel.Clone()
            apply(lChanged)
            Return lChanged
        End Function

		Protected MustOverride Function applies(sel As IPNMLSelectionRO) As Boolean Implements IPNMLModifier.Applies

		Protected MustOverride Sub apply(sel As IPNMLSelection) Implements IPNMLModifier.Apply

	End Class

	''' <summary>
	''' Members are kept in constructor order, and subclasses test and run them in that order.
	''' </summary>
	Public MustInherit Class PNMLCompositeModifier
		Inherits PNMLModifier

		Private ReadOnly _members As New Modifiers.PNMLIModifiers

        ''' <summary>
        ''' the constituent modifiers management
        ''' </summary>
        ''' <returns>the mothod returns the constituent modifiers management</returns>
        Public ReadOnly Property Members As Modifiers.IPNMLIModifiersCountableRO
            Get
                Return _members
            End Get
        End Property

        Protected Sub New(ByVal members As IPNMLModifier())
            For Each m As IPNMLModifier In members
                _members.Add(m)
            Next
        End Sub

    End Class
    ''' <summary>
    ''' UNTIL_PROPERTY-element
    ''' </summary>
    Public Class PNMLUntilPropertyHolds
        Inherits PNMLCompositeModifier

        Private ReadOnly _property As Prop.IPNMLProperty

        Public Sub New(ByVal prop As Prop.IPNMLProperty, ByVal members As IPNMLModifier())
            MyBase.New(members)
            _property = prop
        End Sub

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            If _property.Applies(sel) Then Return False
            For Each mod_ As IPNMLModifier In Members
                If mod_.Applies(sel) Then Return True
            Next
            Return False
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            ' Repeats while the property fails and some member applies. It ends only when the
            ' members make the property hold or all stop applying.
            While applies(sel)
                For Each mod_ As IPNMLModifier In Members
                    If mod_.Applies(sel) Then mod_.Apply(sel)
                Next
            End While
        End Sub
    End Class
    ''' <summary>
    ''' WHILE_PROPERTY-element
    ''' </summary>
    Public Class PNMLWhilePropertyHolds
        Inherits PNMLCompositeModifier

        Private ReadOnly _property As Prop.IPNMLProperty

        Public Sub New(ByVal prop As Prop.IPNMLProperty, ByVal members As IPNMLModifier())
            MyBase.New(members)
            _property = prop
        End Sub

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            If Not _property.Applies(sel) Then
                Return False
            End If
            For Each mod_ As IPNMLModifier In Members
                If mod_.Applies(sel) Then Return True
            Next
            Return False
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            ' Ends only when the property stops holding or no member applies, so the members must
            ' eventually change one of these.
            While applies(sel)
                For Each mod_ As IPNMLModifier In Members
                    If mod_.Applies(sel) Then
                        mod_.Apply(sel)
                    End If
                Next
            End While
        End Sub

    End Class
    ''' <summary>
    ''' WHILE_MORE_SELECTION_CHANGES-element
    ''' </summary>
    Public Class PNMLUntilSameSelectionModifier
        Inherits PNMLCompositeModifier

        Public Sub New(ByVal members As IPNMLModifier())
            MyBase.New(members)
        End Sub

        'there is at least one selection change
        Dim changed As Boolean

        Private Sub isChanged()
            changed = True
        End Sub

        ''' <summary>
        ''' Only the first member decides. With no members this returns False.
        ''' </summary>
        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            For Each m As IPNMLModifier In Members
                Return m.Applies(sel)
            Next
            Return False
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            ' Every change the members make to oSel fires Changed, which sets the changed flag for
            ' another pass.
            Dim oSel As New PNMLObservableSelection(sel.Net)
            AddHandler oSel.Changed, AddressOf isChanged
            oSel.AddRange(sel)
            ' Set before the loop so at least one pass runs.
            changed = True
            While changed
                ' Reset at the start of each pass. Another pass follows only if some member
                ' changed oSel during this one.
                changed = False
                For Each m As IPNMLModifier In Members
                    If m.Applies(oSel) Then m.Apply(oSel)
                Next
            End While
            ' The fixed-point result is copied back into the caller's selection.
            sel.Clear()
            sel.AddRange(oSel)
        End Sub

    End Class
    ''' <summary>
    ''' If_PROPERTY_HOLDS-element. It includes the following groups of elements
    ''' </summary>
    Public Class PNMLIfPropertyHolds
        Inherits PNMLCompositeModifier

        'predicate
        Private ReadOnly _property As Prop.IPNMLProperty

        Public Sub New(ByVal prop As Prop.IPNMLProperty, ByVal members As IPNMLModifier())
            MyBase.New(members)
            _property = prop
        End Sub

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            If Not _property.Applies(sel) Then
                Return False
            End If
            For Each mod_ As IPNMLModifier In Members
                If mod_.Applies(sel) Then Return True
            Next
            Return False
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            ' Runs a single pass. Each member is re-tested against the selection as earlier
            ' members left it.
            If applies(sel) Then
                For Each mod_ As IPNMLModifier In Members
                    If mod_.Applies(sel) Then
                        mod_.Apply(sel)
                    End If
                Next
            End If
        End Sub

    End Class

    ''' <summary>
    ''' The method implements AsLongAsPossible PNMLWhilePropertyHolds
    ''' </summary>
    Public Class PNMLFixedPointModifier
        Inherits PNMLCompositeModifier

        Public Sub New(ByVal members As IPNMLModifier())
            MyBase.New(members)
        End Sub

        ''' <summary>
        ''' Only the first member is tested, and no members gives False.
        ''' </summary>
        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            For Each mod_ As IPNMLModifier In Members
                Return mod_.Applies(sel)
            Next
            Return False
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            While applies(sel)
                For Each mod_ As IPNMLModifier In Members
                    If mod_.Applies(sel) Then
                        mod_.Apply(sel)
                    Else : Exit Sub
                    End If
                Next
            End While
        End Sub
    End Class
    ''' <summary>
    ''' PNMLInitialModifier is a PNMLConditionalModifier with a predicate selecting empty nets
    ''' </summary>
    Public Class PNMLInitialModifier
        Inherits PNMLSelConditionalModifier

        ''' <summary>
        ''' A selection without a net counts as empty.
        ''' </summary>
        Private Shared Function netIsEmpty(sel As IPNMLSelectionRO) As Boolean
            Return sel.Net Is Nothing OrElse sel.Net.IsEmpty
        End Function

        Public Sub New(ByVal m As IPNMLModifier)
            MyBase.New(m, AddressOf netIsEmpty)
        End Sub
    End Class

    ''' <summary>
    ''' Modifier constructed using some elements of the net. The design pattern used
    ''' to characterise this class of the modifiers prescribes the following way to
    ''' build it: it is constructed with a certain selection function, called the 
    ''' primary selection. The design method requires that the actual selection
    ''' passed to the modifier shall be a subselection of the passed selection.
    ''' </summary>
    Public MustInherit Class PNMLModifierWithPrimarySelector
        Inherits PNMLModifier


        Private ReadOnly _primarySelector As PNMLNetElementProvider

        Protected Sub New(ByVal primarySelector As PNMLNetElementProvider)
            Me._primarySelector = primarySelector
        End Sub

        Public Function Primary() As PNMLNetElement

            ' Without a selector there is no primary element. Otherwise the selector is invoked
            ' anew on every call.
            If _primarySelector Is Nothing Then Return Nothing
            Return _primarySelector.Invoke()
        End Function
    End Class

    ''' <summary>
    ''' IPNMLModifier restricted to the net elements satisfying given criterion
    ''' </summary>
    Public Class PNMLSelConditionalModifier
        Inherits PNMLModifier


        ''' <summary>
        ''' the selection providing argument
        ''' </summary>
        Protected ReadOnly criterion As PNMLSelectionPredicate
        ''' <summary>
        ''' the modifier passed to the constructor
        ''' </summary>
        Protected ReadOnly modifier As IPNMLModifier

        Public Sub New(ByVal m As IPNMLModifier, ByVal crit As PNMLSelectionPredicate)
            modifier = m
            criterion = crit
        End Sub

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            'criterion
            If Not criterion(sel) OrElse Not modifier.Applies(sel) Then
                Return False
            End If
            Return True
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            ' Only the criterion is checked here. The wrapped modifier's own Applies is not
            ' consulted before Apply.
            If criterion(sel) Then modifier.Apply(sel)
        End Sub
    End Class

    Public MustInherit Class ReturningEmptySelection
        Inherits PNMLModifier

        Public Sub New()
        End Sub

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            ' apply runs on a clone once for every applies call, so any effect it has beyond that
            ' cloned selection also happens during the test.
            Dim selCopy = sel.Clone()
            apply(selCopy)
            Return selCopy.IsEmpty
        End Function

    End Class

    ''' <summary>
    ''' sets the initial marking of places with no input arcs pointing to them
    ''' </summary>
    Public Class PNMLAddInitialMarking
        Inherits PNMLModifier

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            ' Any place makes this apply, even if no place qualifies for marking, in which case
            ' apply marks nothing.
            Return (sel.Places.Count > 0)
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)

            Dim lModif As IPNMLModifier
            Dim lPlacesWithNoInput As IPNMLSelection = New PNMLSelection(sel.Net)

            For Each p As PNMLPlace In sel.Places
                ' Places that already carry tokens, or have an input arc, are left as they are.
                If p.InputArcs.IsEmpty And (p.Marking.IsEmpty) Then
                    lPlacesWithNoInput.Add(p)
                End If
            Next
            lModif = New PNMLEachElementModifier(New PNMLSetNrOfTokens(1))
            ' Only the markings change. sel itself is returned with the same elements.
            lModif.Apply(lPlacesWithNoInput)
        End Sub

    End Class

    ''' <summary>
    ''' In each page supporting the selection a shape of all transitions supporting the
    ''' selection is replaced with the place modelling Xor-choice where the transition
    ''' was replaced. The abstract transition is deleted after replacement.
    ''' </summary>
    Public Class PNMLChangeToPlaceXor
        Inherits PNMLModifier

        ''' <summary>
        ''' With no transition selected, the loop ends and the function returns the default False.
        ''' </summary>
        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean

            For Each ne As PNMLNetElement In sel
                If TypeOf ne Is PNMLTransition Then
                    Return True
                End If
            Next
        End Function

        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)

            Dim lTrans As PNMLTransition
            Dim lXorPage As PNMLPage
            Dim lArc As PNMLTransPlaceArc
            ' Iterates over a clone because sel gains pages and arcs and loses transitions inside
            ' the loop.
            For Each ne As PNMLNetElement In sel.Clone()
                If TypeOf ne Is PNMLTransition Then
                    'there is a transition in the selection
                    lTrans = CType(ne, PNMLTransition)

                    lXorPage = Xor4Trans(lTrans)
                    sel.Add(lXorPage)
                    'add all transition arcs to the page to the selection
                    For Each lArc In lXorPage.ConnectingArcs
                        sel.Add(lArc)
                    Next
                    'remove the trans. arcs outside page
                    For Each lArc In lTrans.ConnectingArcs
                        ' The old transition's arcs leave the selection before it is deleted, so
                        ' sel keeps no deleted arcs.
                        sel.Remove(lArc)
                    Next
                    ' Removed from sel before Delete so the selection never refers to a deleted
                    ' transition.
                    sel.Remove(lTrans)
                    lTrans.Delete()

                End If
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Defines def_AbstractTrans_(PNMLTransition)-to-page translation:
    ''' Every transition is defined to be at least a point, so at one point 
    ''' the arc can be attached to the transitions and so the translation is 
    ''' always possible.
    ''' Important, the transitions must be disjoint - buried transitions are 
    ''' not permitted.
    ''' all arcs connecting to the passed transition, are needed to be connected
    ''' to the corresponding place.
    ''' 
    ''' </summary>
    Public Class PNMLChangeToSubnet
        Inherits PNMLModifier


        ''' <summary>
        ''' Only PNMLProcess nodes count. With none, the function returns the default False.
        ''' </summary>
        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean

            For Each lTrans As PNMLNode In sel.Nodes
                If TypeOf lTrans Is PNMLProcess Then
                    Return True
                End If
            Next
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)

            'def_SA_all_adjacent_process-trans_are_in_selection 
            If sel.Net Is Nothing Then
                Return
            End If
            'keep clone of sel since we will remove places from it
            For Each m As PNMLNode In sel.Nodes.Clone
                ' A place-like node stays in sel only if all of its adjacent subnets and
                ' transitions are selected too. Otherwise it becomes a boundary node: it is copied
                ' into the page but is not deleted.
                If TypeOf m Is PNMLRefOrPlace Then
                    Dim s = CType(m, PNMLRefOrPlace)
                    For Each lPage As PNMLPage In s.AdjacentSubnets
                        If Not sel.Contains(lPage) Then
                            sel.Remove(m)
                            Exit For
                        End If
                    Next
                    For Each lTrans As PNMLTransition In s.AdjacentTransitions
                        If Not sel.Contains(lTrans) Then
                            sel.Remove(m)
                            Exit For
                        End If
                    Next
                End If
            Next
            'def_SA_All_arcs_connecting_2-trans_from_trans-selection

            For Each ne As PNMLNetElement In sel.Clone
                If TypeOf ne Is PNMLArc Then
                    Dim lArc = CType(ne, PNMLArc)
                    If Not sel.Contains(lArc.sourceNode) OrElse Not sel.Contains(lArc.targetNode) Then
                        sel.Remove(lArc)
                    End If
                End If
            Next
            Dim lPNMLOArc As PNMLArc
            ' lOSel is sel plus every arc of each selected process and both ends of those arcs. It
            ' is what gets copied into the page, while sel stays the set of elements deleted from
            ' the outer net.
            Dim lOSel As IPNMLSelection = New PNMLSelection(sel.Net)
            'adding arcs to sel is not appropriate

            lOSel.AddRange(sel)

            Dim lPNMLOTrans As PNMLProcess = Nothing
            Dim processCounter As Int32 = 0
            For Each lPNMLTrans As PNMLNode In sel.Nodes
                If TypeOf lPNMLTrans Is PNMLProcess Then
                    processCounter += 1
                    If lPNMLOTrans Is Nothing Then
                        'this is the first processTrans of the Selection
                        'for renaming
                        lPNMLOTrans = CType(lPNMLTrans, PNMLProcess)
                    End If
                    'add only connecting Arcs of com-trans 
                    For Each lPNMLOArc In lPNMLTrans.ConnectingArcsWithVirtual
                        lOSel.Add(lPNMLOArc)
                        lOSel.Add(lPNMLOArc.sourceNode)
                        lOSel.Add(lPNMLOArc.targetNode)
                    Next
                End If
            Next

            Dim lPnmlPage As New PNMLPage(lOSel.Center, PNMLNode.DefaultSize, sel.Net)

            ' With exactly one process, the page takes that process's center, name and
            ' description. With several, it keeps lOSel's center and its default name.
            If processCounter = 1 Then
                'only one process
                lPnmlPage.Center = lPNMLOTrans.Center
                lPnmlPage.Name = lPNMLOTrans.Name
                lPnmlPage.Description = lPNMLOTrans.Description
            End If
            'handle transformation of all other net elements
            Dim processExt As IPNMLNetElementBijection
            ' The bijection maps each element of lOSel to its copy inside the page. It is the only
            ' link from an outer place to its copy.
            processExt = lPnmlPage.net.CopyFrom(lOSel)
            For Each lPNMLOTransPlace As PNMLNode In lOSel.Nodes
                'we do not need to handle arcs, the net-copy creates new arcs
                If TypeOf lPNMLOTransPlace Is PNMLRefOrPlace Then
                    Dim rOp1 = CType(lPNMLOTransPlace, PNMLRefOrPlace)
                    ' Reference places, and places outside sel, become reference places in the
                    ' page that point back to the outer node rOp1. This keeps the subnet connected
                    ' to the places left outside.
                    If TypeOf rOp1 Is PNMLReferencePlace OrElse Not sel.Contains(rOp1) Then
                        Dim rOp2 = CType(processExt.Of(rOp1), PNMLRefOrPlace)
                        Dim lRef As New PNMLReferencePlace(rOp2.Center, PNMLRefOrPlace.DefaultSize,
                                                           rOp1,
                                                           rOp2.Container)
                        ' The copy rOp2 is merged into lRef, so lRef takes rOp2's place and arcs
                        ' inside the page.
                        PNMLMergeNodes.Swallow(lRef, rOp2)
                        For Each lPNMLOArc In lRef.ConnectingArcsWithVirtual
                            lRef.Arc.SupportPoints = lPNMLOArc.SupportPoints.Clone
                        Next
                    End If
                End If
            Next

            'delete the objects in sel from the net
            For Each ne As PNMLNetElement In sel
                ne.Delete()
            Next
            'The new subnet is added to sel     
            sel.Clear()
            sel.Add(lPnmlPage)

        End Sub

    End Class

    ''' <summary>
    ''' Composite modifier corresponding to the sequential execution of its constituent
    ''' modifiers
    ''' </summary>
    Public Class PNMLSequentialModifier
        Inherits PNMLCompositeModifier

        Public Sub New(ByVal members As IPNMLModifier())
            MyBase.New(members)
        End Sub

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            For Each mod_ As IPNMLModifier In Members
                If mod_.Applies(sel) Then Return True
            Next
            Return False
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            ' Members run in constructor order, each re-tested on the current selection. One that
            ' does not apply is skipped and the rest still run.
            For Each mod_ As IPNMLModifier In Members
                If mod_.Applies(sel) Then mod_.Apply(sel)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' the Composite modifier selects one of its constituent modifiers in a random way and applies
    ''' the selected modifier to the net
    ''' </summary>
    Public Class PNMLRandomModifier
        Inherits PNMLCompositeModifier

        Public Sub New(ByVal members As IPNMLModifier())
            MyBase.New(members)
        End Sub

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            For Each mod_ As IPNMLModifier In Members
                If mod_.Applies(sel) Then Return True
            Next
            Return False
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            'first we select the applying modifiers
            Dim applyingModifs As New Modifiers.PNMLIModifiers
            For Each mod_ As IPNMLModifier In Members
                If mod_.Applies(sel) Then
                    applyingModifs.Add(mod_)
                End If
            Next
            ' With no applicable member, the selection is left unchanged.
            If applyingModifs.IsEmpty Then
                Return
            End If
            'select at random one of the modifiers
            applyingModifs.Any(rndGen).Apply(sel)
        End Sub

    End Class
    Public Class PNMLWeightedRandomModifier
        Inherits PNMLCompositeModifier

        ''' <summary>
        ''' This set is separate from Members. Modifiers passed to the constructor take part here
        ''' only after SetWeight gives them a weight, and until then applies returns False.
        ''' </summary>
        Private ReadOnly _weightedMembers As New Modifiers.PNMLIModifierWeightedSet


        Public Sub New(ByVal members As IPNMLModifier())
            MyBase.New(members)
        End Sub

        Protected Overrides Sub apply(sel As IPNMLSelection)

            'first we select the applying modifiers
            Dim lSelectedMods As New Modifiers.PNMLIModifierWeightedSet
            For Each mod_ As IPNMLModifier In _weightedMembers
                If mod_.Applies(sel) Then
                    ' Each applicable modifier keeps the weight it has in _weightedMembers, and
                    ' Any draws from these with rndGen.
                    lSelectedMods.SetWeight(mod_, _weightedMembers.Weight(mod_))
                End If
            Next
            If lSelectedMods.IsEmpty Then
                Return
            End If
            'select at random one of the modifiers
            lSelectedMods.Any(rndGen).Apply(sel)
        End Sub

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            For Each mod_ As IPNMLModifier In _weightedMembers
                If mod_.Applies(sel) Then Return True
            Next
            Return False
        End Function

        Public Function Weight(ByVal m As IPNMLModifier) As Double
            Return _weightedMembers.Weight(m)
        End Function

        Public Sub SetWeight(ByVal m As IPNMLModifier, ByVal w As Double)
            _weightedMembers.SetWeight(m, w)
        End Sub

    End Class


    Public Class PNMLAddedOrOriginal
        Inherits PNMLModifier

        Private ReadOnly modifier As IPNMLModifier

        Public Sub New(ByVal m As IPNMLModifier)
            modifier = m
        End Sub


        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            Return modifier.Applies(sel)
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            ' Example: if sel is {a,b} and the modifier turns the clone into {b,c}, sel becomes
            ' {c}. If the clone ends as {a}, sel stays {a,b}.
            Dim selCopy = sel.Clone()
            modifier.Apply(selCopy)
            For Each ne As PNMLNetElement In sel
                selCopy.Remove(ne)
            Next
            ' When the modifier added nothing new, the original selection is kept as it was.
            If Not selCopy.IsEmpty() Then
                sel.Clear()
                sel.AddRange(selCopy)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Model contained in XOR-element:
    ''' </summary>
    Public Class PNMLConditionalOrModifier
        Inherits PNMLCompositeModifier

        Public Sub New(ByVal members As IPNMLModifier())
            MyBase.New(members)
        End Sub

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            For Each mod_ As IPNMLModifier In Members
                If mod_.Applies(sel) Then Return True
            Next
            Return False
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            ' Only the first member that applies, in constructor order, is run.
            For Each mod_ As IPNMLModifier In Members
                If mod_.Applies(sel) Then
                    mod_.Apply(sel)
                    Return
                End If
            Next
        End Sub

    End Class
    Public Class PNMLConditionalAndModifier
        Inherits PNMLCompositeModifier

        Public Sub New(ByVal members As IPNMLModifier())
            MyBase.New(members)
        End Sub

        ''' <summary>
        ''' The first member alone decides, and with no members this returns False.
        ''' </summary>
        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            For Each mod_ As IPNMLModifier In Members
                If mod_.Applies(sel) Then
                    Return True
                Else
                    Return False
                End If
            Next
            Return False
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            ' Stops at the first member that does not apply. Changes made by earlier members stay.
            For Each mod_ As IPNMLModifier In Members
                If Not mod_.Applies(sel) Then
                    Exit Sub
                Else : mod_.Apply(sel)
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Models PNMLEACH-element.
    ''' </summary>
    Public Class PNMLEachElementAsSelModifier
        Inherits PNMLModifier

        Private ReadOnly modifier As IPNMLModifier

        Public Sub New(ByVal m As IPNMLModifier)
            modifier = m
        End Sub


        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            ' True as soon as any single element, taken alone, satisfies the modifier.
            Dim tmpsel As IPNMLSelection = New PNMLSelection(sel.Net)
            For Each ne As PNMLNetElement In sel
                tmpsel.Add(ne)
                If modifier.Applies(tmpsel) Then Return True
                tmpsel.Clear()
            Next
            Return False
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            Dim tmpsel As IPNMLSelection = New PNMLSelection(sel.Net)

            For Each ne As PNMLNetElement In sel.Clone()
                tmpsel.Add(ne)
                If modifier.Applies(tmpsel) Then modifier.Apply(tmpsel)
                ' Each element is replaced in sel by what the modifier made of it. If the modifier
                ' did not apply, tmpsel still holds ne and ne is put back. Example: for {a,b},
                ' where {a} becomes {a1,a2} and b is skipped, the result is {a1,a2,b}.
                sel.Remove(ne)
                sel.AddRange(tmpsel)
                tmpsel.Clear()
            Next
        End Sub

    End Class

    Public Class PNMLEachElementModifier
        Inherits PNMLModifier

        Private ReadOnly _elemModifier As PNMLElementModifier

        Public Sub New(ByVal elemModifier As PNMLElementModifier)
            _elemModifier = elemModifier
        End Sub

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            For Each ne As PNMLNetElement In sel
                If _elemModifier.applies(ne) Then Return True
            Next
            Return False
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            ' The selection is not changed; only elements the element modifier accepts are
            ' altered.
            For Each ne As PNMLNetElement In sel
                If _elemModifier.applies(ne) Then _elemModifier.apply(ne)
            Next
        End Sub
    End Class
    Public Class PNMLTestedOnPrimaryModifier
        Inherits PNMLOnPrimaryModifier


        Public Sub New(ByVal m As IPNMLModifier, ByVal primarySelector As PNMLNetElementProvider)
            MyBase.New(m, primarySelector)
        End Sub

        ''' <summary>
        ''' apply skips the primary test and runs the modifier on the whole selection. applies,
        ''' inherited, still judges only the isolated primary element.
        ''' </summary>
        Protected Overrides Sub apply(sel As IPNMLSelection)
            modifier.Apply(sel)
        End Sub

    End Class
    ''' <summary>
    ''' Specialises PNMLModifierWithPrimarySelector to modifiers
    ''' operating on the only selection element
    ''' </summary>
    Public Class PNMLOnPrimaryModifier
        Inherits PNMLModifierWithPrimarySelector

        Protected ReadOnly _modifier As IPNMLModifier

        Protected ReadOnly Property modifier As IPNMLModifier
            Get
                Return _modifier
            End Get
        End Property


        Public Sub New(ByVal m As IPNMLModifier, ByVal primarySelector As PNMLNetElementProvider)
            MyBase.New(primarySelector)
            _modifier = m
        End Sub


        Public Sub New(ByVal elemModifier As PNMLElementModifier, ByVal primarySelector As PNMLNetElementProvider)
            Me.New(New PNMLEachElementModifier(elemModifier), primarySelector)
        End Sub

        ''' <summary>
        ''' A new single-element selection is built on every access, in the primary element's
        ''' container.
        ''' </summary>
        Protected ReadOnly Property primarySelection As IPNMLSelection
            Get
                'theSelection contains only the primary element passed to the object
                Dim primaryElem = Primary()
                If primaryElem Is Nothing Then Return Nothing
                Dim theSelection As New PNMLSelection(primaryElem.Container)
                theSelection.Add(primaryElem)
                Return theSelection
            End Get
        End Property

        ''' <summary>
        ''' sel is ignored; the result depends only on the primary element. No primary gives False.
        ''' </summary>
        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            'local condition are replaced by some external conditions tested on the isolated 
            'primary element of the selection
            Dim ts = primarySelection
            If ts Is Nothing Then Return False
            Return modifier.Applies(ts)
        End Function

        ''' <summary>
        ''' Primary is invoked once inside applies and again to build the selection passed to the
        ''' modifier, so the selector must return the same element both times. sel itself is not
        ''' changed here.
        ''' </summary>
        Protected Overrides Sub apply(sel As IPNMLSelection)
            'local condition are replaced by some external conditions tested on the isolated 
            'primary element of the selection
            If Not applies(sel) Then Exit Sub
            'the condition of modifier is satisfied so the modifier instruction is executed
            'applied to the primary element
            modifier.Apply(primarySelection)
        End Sub

    End Class
    ''' <summary>
    ''' The method models PNMLSelectiveModifier which apply its argument to the only
    ''' selected object R_W satisfying given criterion. In comparison with
    ''' the current element of the selection in the case of PNMLElementModifier,
    ''' this element accepts any non empty set as its argument.
    ''' 
    ''' </summary>
    Public Class PNMLSelectiveModifier
        Inherits PNMLModifier

        'the modifier argument
        Private ReadOnly modifier As IPNMLModifier
        ''' <summary>
        ''' the selection providing argument
        ''' </summary>
        Private ReadOnly criterion As PNML.Collections.PNMLNetElementPredicate

        Public Sub New(ByVal m As IPNMLModifier, ByVal crit As PNML.Collections.PNMLNetElementPredicate)
            modifier = m
            criterion = crit
        End Sub

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            'applicability of the argument modifier to the selection satisfying
            'criterion is tested
            Return modifier.Applies(sel.OnlyRW(criterion))
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            'if modifier does not apply, selection is left as it is
            If Not applies(sel) Then Exit Sub
            'application objects modified by modifier argument and satisfying criterion
            Dim oModSel As New PNMLObservableSelection(sel.Net)
            ' The subset is filled before the handlers are attached, so this initial fill is not
            ' mirrored back into sel.
            oModSel.AddRange(sel.OnlyRW(criterion))
            'all modifications of orginal selection are propagated to all its objects
            'satisfying criterion
            AddHandler oModSel.Adding, AddressOf sel.Add
            AddHandler oModSel.Removing, AddressOf sel.Remove
            AddHandler oModSel.Clearing, AddressOf sel.RemoveRange
            modifier.Apply(oModSel)
        End Sub

    End Class
    Public Class PNMLNonModifier
        Inherits PNMLModifier

        Private ReadOnly _applies As Boolean

        ''' <summary>
        ''' Applicability is fixed at construction, and apply leaves both the selection and the net
        ''' unchanged.
        ''' </summary>
        Public Sub New(ByVal applies As Boolean)
            _applies = applies
        End Sub

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            'nothing one can detect here
            Return _applies
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            'so far no changes - no code
        End Sub

    End Class

    ''' <summary>
    ''' The method models PNMLModifierWithDeselectedPrimary element which is analogous to PNMLTestedOnPrimaryModifier
    ''' with the primary element removed from the selection.
    ''' In particular object defined by the PNMLWithDeselectedPrimary  shall be applied to a selection with the primary
    ''' element removed. After its execution the primary
    ''' shall not be added.
    ''' </summary>
    Partial Public Class PNMLWithDeselectedPrimaryModifier
        Inherits PNMLModifierWithPrimarySelector

        Private ReadOnly _modifier As IPNMLModifier

        Public Sub New(ByVal m As PNMLModifierWithPrimarySelector)
            MyBase.New(AddressOf m.Primary)
            _modifier = m
        End Sub


        Protected ReadOnly Property modifier As IPNMLModifier
            Get
                Return _modifier
            End Get
        End Property

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            ' The primary element is removed only from a clone here, so sel is unchanged by the
            ' test.
            Dim withoutPrimary = sel.Clone()
            withoutPrimary.Remove(Primary())
            Return modifier.Applies(withoutPrimary)
        End Function

        ''' <summary>
        ''' The primary element is removed from sel itself and stays out of the result.
        ''' </summary>
        Protected Overrides Sub apply(sel As IPNMLSelection)
            If Not applies(sel) Then Exit Sub
            'applicability condition satisfied
            sel.Remove(Primary())
            'apply continues with removed primary element from the selection
            modifier.Apply(sel)
            'still not added back to the selection
        End Sub

    End Class


End Namespace
