Imports PNML
Imports PNML.Collections

Namespace PNMLModifiers
''' <summary>
''' Replaces the pages in a selection either by a single transition or by their flattened content.
''' </summary>
Public Class PNMLChangeToTransition : Inherits PNMLModifier
    Private ReadOnly _keepContent As Boolean

    ''' <summary>
    ''' A modifier that converts pages.
    ''' </summary>
    ''' <param name="keepContent">Put the page content into the parent net instead of a transition?</param>
    Public Sub New(ByVal keepContent As Boolean)
        _keepContent = keepContent
    End Sub

    ''' <summary>
    ''' Copies the content of a page into its container, merges the reference places with the
    ''' places they refer to, deletes the page and returns the copied elements.
    ''' </summary>
    Private Shared Function flatten(ByVal page As PNMLPage) As IPNMLSelection
        Dim content As IPNMLSelection = page.net.ContentAsSelection
        Dim result As IPNMLSelection
        Dim copies As IPNMLNetElementBijection = page.Container.CopyFrom(content)
        Dim refPlaces As New PNMLReferencePlaces()
        result = New PNMLSelection(page.Container)
        For Each original As PNMLNetElement In copies.Domain
            Dim copy As PNMLNetElement = copies.[Of](original)
            ' Elements without a copy, or copied into another container, are neither returned nor
            ' merged.
            If copy Is Nothing Then Continue For
            If copy.Container IsNot page.Container Then Continue For
            ' Reference places are kept out of the result because their copies are merged into the
            ' places they refer to.
            If TypeOf original Is PNMLReferencePlace Then
                refPlaces.Add(DirectCast(original, PNMLReferencePlace))
            Else
                result.Add(copy)
            End If
        Next
        For Each refPlace As PNMLReferencePlace In refPlaces
            Dim copiedPlace As PNMLRefOrPlace = DirectCast(copies.[Of](refPlace), PNMLRefOrPlace)
            ' The copy's arcs are taken out of the result before the merge.
            For Each arc As PNMLArc In copiedPlace.ConnectingArcsWithVirtual
                result.Remove(arc)
            Next
            ' Clearing the marking means the copy brings no tokens into the merge.
            If TypeOf copiedPlace Is PNMLPlace Then
                copiedPlace.MyPlace.Marking.Clear()
            End If
            PNMLMergeNodes.Swallow(refPlace.Ref, copiedPlace)
        Next
        page.Delete()
        ' The content is centred where the page was, then other elements are shifted aside
        ' vertically to give it room. The Static stretcher is shared by all calls.
        result.Center = page.Center
        Static stretcher As New PNML1DStretcher(True, False)
        stretcher.Apply(result)
        Return result
    End Function

    Default Protected Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            For Each el As PNMLNetElement In sel
                If TypeOf el Is PNMLPage Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' A transition replacing the page, with the summed processing times and costs and all roles of
    ''' the page's transitions and arcs to the places the page's reference places refer to.
    ''' </summary>
    Public Shared Function ConvertedToTransition(ByVal page As PNMLPage) As PNMLTransition
        ' Times and costs are plain sums over all transitions of the page net. For example, means
        ' of 3 and 5 give 8, and deviations are summed the same way. Every transition's roles are
        ' added.
        Dim costFixed, timeDeviation, timeMean, costPerTimeUnit As Double
        Dim transition As New PNMLTransition(False, page.Center, page.Dimension, page.Container)
        transition.Name = page.Name
        transition.Description = page.Description
        timeMean = 0
        timeDeviation = 0
        costFixed = 0
        costPerTimeUnit = 0
        Dim arcs As PNMLTransPlaceArcs
        For Each tr As PNMLTransition In page.net.AllTransitions()
            timeMean += tr.ProcessingTimeMean
            timeDeviation += tr.ProcessingTimeDeviation
            costFixed += tr.ProcessingCostFixed
            costPerTimeUnit += tr.ProcessingCostPerTimeUnit
            For Each role As PNMLRole In tr.PossibleRoles
                transition.AddRole(role)
            Next
        Next
        transition.ProcessingTimeMean = timeMean
        transition.ProcessingTimeDeviation = timeDeviation
        transition.ProcessingCostFixed = costFixed
        transition.ProcessingCostPerTimeUnit = costPerTimeUnit
        arcs = New PNMLTransPlaceArcs()
        ' One arc per reference place, from the new transition to the place it refers to. Type,
        ' name and token counts are copied, and the support points are cloned so the new arc has
        ' its own list.
        For Each refPlace As PNMLReferencePlace In page.net.refPlace
            Dim arc As New PNMLTransPlaceArc(refPlace.ArcType, transition, refPlace.Ref)
            arc.Name = refPlace.Name
            arc.Description = refPlace.Description
            arc.SupportPoints = refPlace.Arc.SupportPoints.Clone()
            arc.SetNrTokensConsumed(refPlace.Arc.NrTokensConsumed)
            arc.SetNrTokensProduced(refPlace.Arc.NrTokensProduced)
            arcs.Add(arc)
        Next
        ' The page is deleted only after all values have been read from it.
        page.Delete()
        Return transition
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
        ' The loop iterates a clone because it removes from and adds to sel.
        For Each el As PNMLNetElement In sel.Clone()
            If TypeOf el Is PNMLPage Then
                Dim page As PNMLPage = DirectCast(el, PNMLPage)
                ' The page and its arcs leave the selection before the conversion deletes them.
                ' The replacement is added so the selection follows the result.
                sel.Remove(page)
                For Each arc As PNMLArc In page.ConnectingArcsWithVirtual
                    sel.Remove(arc)
                Next
                If _keepContent Then
                    sel.AddRange(flatten(page))
                Else
                    Dim transition As PNMLTransition = ConvertedToTransition(page)
                    sel.Add(transition)
                End If
            End If
        Next
    End Sub
End Class
End Namespace
