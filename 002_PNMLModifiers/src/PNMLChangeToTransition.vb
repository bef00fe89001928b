' Replaces each selected page either with its own content or with a single transition, and updates
' the selection to match. apply walks a copy of the selection, drops each page and its arcs from
' it, and adds whatever replaced the page. Flattening copies the page content into the surrounding
' net, merges copied reference places into the places they refer to, deletes the page and
' stretches the neighbourhood. Conversion builds one transition that sums the page's transitions
' and links the referenced places to it directly.
Imports PNML
Imports PNML.Collections
Imports PNMLUtilities

Namespace PNMLModifiers
    Public Class PNMLChangeToTransition
        Inherits PNMLModifier

        Private ReadOnly _keepContent As Boolean

        Public Sub New(ByVal keepContent As Boolean)
            _keepContent = keepContent
        End Sub

        Private Shared Function flatten(ByVal page As PNMLPage) As IPNMLSelection
            Dim pageContent As IPNMLSelection = page.net.ContentAsSelection
            ' CopyFrom duplicates the content into the page's container and returns the
            ' original-to-copy map that everything below relies on.
            Dim map As IPNMLNetElementBijection = page.Container.CopyFrom(pageContent)
            Dim placeRefs As PNMLReferencePlaces = New PNMLReferencePlaces
            Dim result As IPNMLSelection = New PNMLSelection(page.Container)
            For Each orig As PNMLNetElement In map.Domain
                Dim copy As PNMLNetElement = map.Of(orig)
                ' Elements with no copy, or whose copy landed outside the page's container, are
                ' left out of the result; reference places are held back for merging.
                If copy Is Nothing Then
                ElseIf copy.Container IsNot page.Container Then
                ElseIf TypeOf orig Is PNMLReferencePlace Then
                    placeRefs.Add(CType(orig, PNMLReferencePlace))
                Else
                    result.Add(copy)
                End If
            Next
            For Each placeRef As PNMLReferencePlace In placeRefs
                Dim nowRefOrPlace As PNMLRefOrPlace = CType(map.Of(placeRef), PNMLRefOrPlace)
                ' The copy's arcs are dropped from the result before the copy is swallowed into
                ' the place it refers to.
                For Each connArc As PNMLArc In nowRefOrPlace.ConnectingArcsWithVirtual
                    result.Remove(connArc)
                Next
                If TypeOf nowRefOrPlace Is PNMLPlace Then
                    nowRefOrPlace.MyPlace.Marking.Clear()
                End If
                PNMLMergeNodes.Swallow(placeRef.Ref, nowRefOrPlace)
            Next
            page.Delete()
            result.Center = page.Center
            ' Static, so one vertical, non-compact stretcher is shared by every call and pushes
            ' nearby elements away from the placed content.
            Static honorAuxTransitions As IPNMLModifier = New PNML1DStretcher(True, False)
            honorAuxTransitions.Apply(result)
            Return result
        End Function

        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            For Each el As PNMLNetElement In sel
                If TypeOf el Is PNMLPage Then Return True
            Next
            Return False
        End Function

        Public Shared Function ConvertedToTransition(ByVal page As PNMLPage) As PNMLTransition
            Dim trans As PNMLTransition = New PNMLTransition(False, page.Center, page.Dimension, page.Container)
            trans.Name = page.Name
            trans.Description = page.Description
            Dim meanTime As Double = 0
            Dim devTime As Double = 0
            Dim fixedCost As Double = 0
            Dim costPerTime As Double = 0
            ' Times and costs are summed over the inner transitions: means of 3 and 5 give 8, and
            ' deviations are added the same way. Every role they allow is added to the new
            ' transition.
            For Each internal As PNMLTransition In page.net.AllTransitions
                meanTime += internal.ProcessingTimeMean
                devTime += internal.ProcessingTimeDeviation
                fixedCost += internal.ProcessingCostFixed
                costPerTime += internal.ProcessingCostPerTimeUnit
                For Each role As PNMLRole In internal.PossibleRoles
                    trans.AddRole(role)
                Next
            Next
            trans.ProcessingTimeMean = meanTime
            trans.ProcessingTimeDeviation = devTime
            trans.ProcessingCostFixed = fixedCost
            trans.ProcessingCostPerTimeUnit = costPerTime

            Dim translArcs As PNMLTransPlaceArcs = New PNMLTransPlaceArcs
            ' Each reference place becomes a direct arc from the new transition to its referenced
            ' place. The arc copies the type, name, description, a clone of the support points,
            ' and the token counts.
            For Each placeRef As PNMLReferencePlace In page.net.refPlace
                Dim newTransArc As PNMLTransPlaceArc = New PNMLTransPlaceArc(placeRef.ArcType, trans, placeRef.Ref)
                newTransArc.Name = placeRef.Name
                newTransArc.Description = placeRef.Description
                newTransArc.SupportPoints = placeRef.Arc.SupportPoints.Clone()
                newTransArc.SetNrTokensConsumed(placeRef.Arc.NrTokensConsumed)
                newTransArc.SetNrTokensProduced(placeRef.Arc.NrTokensProduced)
                translArcs.Add(newTransArc)
            Next
            page.Delete()
            Return trans
        End Function

        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            ' The loop iterates over a clone because the selection is edited inside it.
            For Each el As PNMLNetElement In sel.Clone
                If TypeOf el Is PNMLPage Then
                    Dim page As PNMLPage = CType(el, PNMLPage)
                    sel.Remove(page)
                    For Each arc As PNMLArc In page.ConnectingArcsWithVirtual
                        sel.Remove(arc)
                    Next
                    If _keepContent Then
                        sel.AddRange(flatten(page))
                    Else
                        sel.Add(ConvertedToTransition(page))
                    End If
                End If
            Next
        End Sub

    End Class
End Namespace
