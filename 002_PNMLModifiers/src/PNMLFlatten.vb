' Holds three selection modifiers. PNMLChangeToTransition replaces each selected page in one of
' two ways: by a copy of its subnet merged into the surrounding net (flatten), or by a single
' transition that carries the subnet's summed figures and its outer arcs (ConvertedToTransition).
' PNMLDelete deletes the selection together with the virtual arcs attached to its places, then
' prunes source and sink transitions in the affected subnets. PNML1DStretcher pushes the rest of
' the net away from a selection along one axis until nothing overlaps its margined bounding box;
' flatten uses it to make room for the inserted content.
Imports System.Drawing
Imports PNML
Imports PNML.Collections
Namespace PNMLModifiers
    Partial Public Class PNMLChangeToTransition
        Inherits PNMLModifier

#Region " Flatten "
        ''' <summary>
        ''' keepContent chooses the path taken in apply: True flattens pages, False turns them into
        ''' transitions.
        ''' </summary>
        Public Sub New(ByVal keepContent As Boolean)
            _keepContent = keepContent
        End Sub


#Region "flatten"
        ''' <summary>
        ''' Copies the page's subnet into the page's container and joins each copied reference place
        ''' to the node it refers to. It then deletes the page and returns the copied content,
        ''' centred on the page.
        ''' </summary>
        Private Shared Function flatten(ByVal page As PNMLPage) As IPNMLSelection
            Dim content As IPNMLSelection = CType(page.net, PNMLNet).ContentAsSelection
            Dim elt As PNMLNetElement
            Dim copy As PNML.Collections.IPNMLNetElementBijection
            Dim reference As PNMLReferencePlaces
            Dim contentCopy As IPNMLSelection
            ' copy maps each original element of the subnet to its copy, and Of gives the copy for
            ' an original.
            copy = page.Container.CopyFrom(content)
            reference = New PNMLReferencePlaces
            contentCopy = New PNMLSelection(page.Container)
            For Each eltIn As PNMLNetElement In copy.Domain
                elt = copy.Of(eltIn)
                If elt IsNot Nothing AndAlso elt.Container Is page.Container Then ' the copy must be IN the same net!
                    ' Reference places are collected as originals (eltIn) for the merge below and
                    ' are never added to the returned content.
                    If TypeOf eltIn Is PNMLReferencePlace Then
                        reference.Add(CType(eltIn, PNMLReferencePlace))
                    Else
                        contentCopy.Add(elt)
                    End If
                End If
            Next
            Dim rp As PNMLReferencePlace
            Dim rpCopy As PNMLRefOrPlace
            For Each rp In reference
                ' rp is the original in the list ============ of pages
                ' rpCopy is the copy in ========================= the real net 
                rpCopy = CType(copy.Of(rp), PNMLRefOrPlace)
                ' Remove all connecting arcs,
                ' and if it is a Place, unmark it (= clear contents)

                For Each ac As PNMLArc In rpCopy.ConnectingArcsWithVirtual
                    contentCopy.Remove(ac)
                Next
                If TypeOf rpCopy Is PNMLPlace Then
                    rpCopy.MyPlace.Marking.Clear()
                End If
                ' Finally: merge them !
                PNMLMergeNodes.Swallow(rp.Ref, rpCopy)
            Next
            ' Once the page is deleted, the copied content is moved as a whole onto page.Center.
            page.Delete()
            contentCopy.Center = page.Center

            ' and space things a little...
            Static stretcher As New PNML1DStretcher(True, False)
            ' The Static local is created once and shared by every call. It stretches horizontally
            ' without compact, so the rest of the net is pushed left and right to clear the
            ' inserted content.
            stretcher.Apply(contentCopy) ' reallyDoIt is true

            Return contentCopy
        End Function
#End Region

#End Region

#Region "applies"
        ''' <summary>
        ''' True if at least one selected element is a page.
        ''' </summary>
        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
            For Each elt As PNMLNetElement In sel
                If TypeOf elt Is PNMLPage Then Return True
            Next
            Return False
        End Function
#End Region
        ''' <summary>
        ''' Builds the replacement transition in the page's container at the page's position and
        ''' size. Timing and cost figures are plain sums over every transition of the subnet, so
        ''' inner means of 2 and 3 give 5. The roles of each inner transition are added to it.
        ''' </summary>
        Public Shared Function ConvertedToTransition(ByVal page As PNMLPage) As PNMLTransition
            Dim T As PNMLTransition = New PNMLTransition(False, page.Center, page.Dimension, page.Container)
            T.Name = page.Name
            T.Description = page.Description
            Dim c, d, e, f As Double
            c = 0
            d = 0
            e = 0
            f = 0
            For Each trans As PNMLTransition In CType(page.net, PNMLNet).AllTransitions
                c += trans.ProcessingTimeMean
                d += trans.ProcessingTimeDeviation
                e += trans.ProcessingCostFixed
                f += trans.ProcessingCostPerTimeUnit
                For Each rl As PNMLRole In trans.PossibleRoles
                    T.AddRole(rl)
                Next
            Next
            T.ProcessingTimeMean = c
            T.ProcessingTimeDeviation = d
            T.ProcessingCostFixed = e
            T.ProcessingCostPerTimeUnit = f

            ' Only the OUTER (connecting) arcs are needed, rebind them to the 
            '  new transition
            Dim arcs As New PNMLTransPlaceArcs
            Dim arc As PNMLTransPlaceArc
            ' Each reference place of the subnet becomes an arc between the new transition and the
            ' node it refers to. The arc keeps the reference place's type, name and description,
            ' plus the support points and token counts of its arc.
            For Each ref As PNMLReferencePlace In CType(page.net, PNMLNet).refPlace
                arc = New PNMLTransPlaceArc(ref.ArcType, T, ref.Ref)
                arc.Name = ref.Name
                arc.Description = ref.Description
                arc.SupportPoints = CType(ref.Arc, PNMLArc).SupportPoints.Clone
                arc.SetNrTokensConsumed(ref.Arc.NrTokensConsumed)
                arc.SetNrTokensProduced(ref.Arc.NrTokensProduced)
                arcs.Add(arc)
            Next
            ' The page is deleted last, because the loop above still reads its reference places
            ' and their arcs.
            page.Delete()
            Return T
        End Function
        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            ' Iterates over a clone because the selection is changed inside the loop.
            For Each elt As PNMLNetElement In sel.Clone
                If TypeOf elt Is PNMLPage Then
                    ' elt is a Page. Substitute the contents to the selection
                    Dim page As PNMLPage = CType(elt, PNMLPage)
                    ' The page and its connecting arcs leave the selection before the net changes,
                    ' so the selection ends up holding the new content or transition in their
                    ' place.
                    sel.Remove(page)
                    For Each arc As PNMLArc In page.ConnectingArcsWithVirtual
                        sel.Remove(arc)
                    Next
                    ' and now, modify the net...
                    If _keepContent Then
                        ' keep content: "flatten" the subnet
                        sel.AddRange(flatten(page))
                    Else
                        Dim P As PNMLTransition = ConvertedToTransition(page)
                        sel.Add(P)
                    End If
                End If
            Next
        End Sub
    End Class

    Public Class PNMLDelete
        Inherits PNMLModifier
#Region "applies"

        ''' <summary>
        ''' Any non-empty selection can be deleted.
        ''' </summary>
        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
            Return Not sel.IsEmpty
        End Function
#End Region
        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            ' delete also all connecting virtual arcs
            For Each refP As PNMLRefOrPlace In sel.RefOrPlaces
                For Each ac As PNMLPagePlaceArc In refP.ConnectingVirtualArcs
                    sel.Add(ac)
                Next
            Next
            Dim oldNets As New PNMLNets
            Dim tp_arc As PNMLTransPlaceArc
            Dim pn As PNMLSubNet
            ' Before deleting, this collects, once each, the subnets that hold a transition-place
            ' arc at the pin of a selected virtual arc and whose own container IsPlaceXor; they
            ' are tidied after the deletion.
            For Each virtarc As PNMLPagePlaceArc In sel.ArcsVirtual
                For Each tp_arc In CType(virtarc.Pin, PNMLRefOrPlace).ConnectingArcsInclRefs
                    pn = CType(tp_arc.Container, PNMLSubNet)
                    If Not oldNets.Contains(pn) AndAlso pn.Container.IsPlaceXor Then oldNets.Add(tp_arc.Container)
                Next
            Next
            For Each elt As PNMLNetElement In sel
                elt.Delete()
            Next
            ' Every selected element has been deleted, so the selection is emptied.
            sel.Clear()
            Dim p As PNMLPlace
            Dim pres As IPNMLTransitionsCountableRO
            Dim post As IPNMLTransitionsCountableRO
            Dim i, j As Integer
            For Each net As PNMLNet In oldNets
                ' Only the place returned by net.place.One is examined; a net for which it returns
                ' Nothing is skipped.
                p = net.place.One
                If p Is Nothing Then
                    Continue For
                End If
                pres = p.Preset
                i = pres.Count
                ' Transitions with an empty preset are deleted while more than one remains in the
                ' place's preset, so at least one survives: three such transitions lose two.
                ' Clones are iterated because Delete changes the sets.
                For Each t As PNMLTransition In pres.Clone
                    If t.Preset.IsEmpty AndAlso i > 1 Then
                        t.Delete()
                        i -= 1
                    End If
                Next
                post = p.Postset
                j = post.Count
                ' Same rule for the postset, deleting transitions whose own postset is empty.
                For Each t As PNMLTransition In post.Clone
                    If t.Postset.IsEmpty AndAlso j > 1 Then
                        t.Delete()
                        j -= 1
                    End If
                Next
            Next
        End Sub
    End Class

    Partial Public Class PNML1DStretcher
        Inherits PNMLHVAdjustment
        ''' <summary>
        ''' vertically picks the axis to push along; compact limits the pushed elements to those
        ''' lying across the selection's band.
        ''' </summary>
        Public Sub New(ByVal vertically As Boolean, ByVal compact As Boolean)
            MyBase.new(vertically)
            m_compact = compact
        End Sub
#Region "applies"
        ''' <summary>
        ''' Asks shiftAside without moving anything.
        ''' </summary>
        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
            Return shiftAside(sel, False)
        End Function
#End Region
        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            shiftAside(sel, True)
        End Sub
        ''' <summary>
        ''' Splits the other elements into those before the selection's centre and the rest, then
        ''' moves each group outward just enough to clear the margined bounding box. Groups that
        ''' already clear it are never pulled closer. Returns whether either group needed a move.
        ''' </summary>
        Private Function shiftAside(ByVal sel As IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
            If Not sel.HasPosition Then Return False
            Dim rect As Rectangle = sel.BoundingBoxMargined
            Dim answer As Boolean
            Dim rest As IPNMLSelection
            Dim others As IPNMLselectionRO
            Dim otherSide As IPNMLSelection
            Dim s1, s2 As Integer
            If vertically Then
                ' extend vertically.
                '  s1: the distance to be shifted upwards
                '  s2: the distance to be shifted downwards
                If m_compact Then
                    ' In compact mode, only elements between the box's left and right edges are
                    ' considered.
                    others = sel.Net.ContentAsSelection.LeftOf(rect.Right).RightOf(rect.Left).Except(sel)
                Else
                    others = sel.Net.ContentAsSelection.Except(sel)
                End If
                answer = False
                rest = others.Above(sel.Center.Y)
                If rest.HasPosition Then
                    ' s1 is negative only when the upper group reaches below rect.Top: a box top
                    ' of 100 and a group bottom of 120 give s1 = -20, which moves the group up by
                    ' 20.
                    s1 = Math.Min(0, rect.Top - rest.BoundingBox.Bottom)
                    If s1 <> 0 Then
                        answer = True
                        If reallyDoIt Then rest.Offset(New Point(0, s1))
                    End If
                End If
                otherSide = others.Except(rest)
                If otherSide.HasPosition Then
                    ' s2 is positive only when the remaining group starts above rect.Bottom.
                    s2 = Math.Max(0, rect.Bottom - otherSide.BoundingBox.Top)
                    If s2 <> 0 Then
                        answer = True
                        If reallyDoIt Then otherSide.Offset(New Point(0, s2))
                    End If
                End If
            Else
                ' extend horizontally
                '  s1: the distance to be shifted to the left
                '  s2: the distance to be shifted to the right
                If m_compact Then
                    ' In compact mode, only elements between the box's top and bottom edges are
                    ' considered.
                    others = sel.Net.ContentAsSelection.Above(rect.Bottom).Below(rect.Top).Except(sel)
                Else
                    others = sel.Net.ContentAsSelection.Except(sel)
                End If
                answer = False
                ' Mirrors the vertical case, splitting the elements at the selection's centre X.
                rest = others.LeftOf(sel.Center.X)
                If rest.HasPosition Then
                    s1 = Math.Min(0, rect.Left - rest.BoundingBox.Right)
                    If s1 <> 0 Then
                        answer = True
                        If reallyDoIt Then rest.Offset(New Point(s1, 0))
                    End If
                End If
                otherSide = others.Except(rest)
                If otherSide.HasPosition Then
                    s2 = Math.Max(0, rect.Right - otherSide.BoundingBox.Left)
                    If s2 <> 0 Then
                        answer = True
                        If reallyDoIt Then otherSide.Offset(New Point(s2, 0))
                    End If

                End If
            End If
            Return answer
        End Function

    End Class
End Namespace
