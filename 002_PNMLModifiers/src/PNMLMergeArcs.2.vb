' Merges selected transition-place arcs into a coinciding arc that joins the same transition and
' place. applies and apply both find a partner through arcToMergeWith, which searches the place's
' connecting arcs. apply first records every selected-arc-to-partner pair in a table. Then, for
' each pair, it folds the arc into its partner, puts the partner into the selection in its place,
' and deletes the arc.
Imports PNML
Imports PNML.Collections

Namespace PNMLModifiers
Public Class PNMLMergeArcs
    Inherits PNMLModifier

    Private Shared ReadOnly Property arcToMergeWith(ByVal arc As PNMLTransPlaceArc) As PNMLTransPlaceArc
        Get
            ' Returns the first connecting arc of the place that shares the transition, has a
            ' combinable type and coincides with arc; this can be arc itself, which callers
            ' exclude.
            For Each a2 As PNMLTransPlaceArc In CType(arc.placeNode, PNMLNode).ConnectingArcs
                If arc.transNode Is a2.transNode _
                   AndAlso PNMLTransPlaceArc.CanCombineTypes(arc.FullType, a2.FullType) _
                   AndAlso CType(arc, PNMLArc).CoincidesWith(a2) _
                   Then Return (a2)
            Next
            Return (Nothing)
        End Get
    End Property

    Protected Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            For Each elem As PNMLNetElement In sel
                If TypeOf (elem) Is PNMLTransPlaceArc Then
                    Dim arc As PNMLTransPlaceArc = elem
                    Dim arc2 As PNMLTransPlaceArc = arcToMergeWith(arc)
                    If arc2 IsNot Nothing AndAlso arc2 IsNot arc Then Return True
                End If
            Next
            Return (False)
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
        'replacing all sel arcs a by a.arcToMergeWith
        Dim replacements As New Hashtable
        For Each elem As PNMLNetElement In sel
            If TypeOf (elem) Is PNMLTransPlaceArc Then
                Dim arc As PNMLTransPlaceArc = elem
                Dim arc2 As PNMLTransPlaceArc = arcToMergeWith(arc)
                If arc2 IsNot Nothing AndAlso arc2 IsNot arc Then replacements(elem) = arc2
            End If
        Next

        Dim rep As PNMLTransPlaceArc
        Dim rep2 As PNMLTransPlaceArc
        For Each repClave As PNMLTransPlaceArc In replacements.Keys
            rep = repClave
            rep2 = replacements(rep)
            ' Directed channel arcs add their token counts: consumed counts of 2 and 1 give 3. Any
            ' other type instead sets the partner to the combined type of both arcs.
            If PNMLTransPlaceArc.IsDirectedChannelType(rep.FullType) Then
                rep2.SetNrTokensConsumed(rep.NrTokensConsumed + rep2.NrTokensConsumed)
                rep2.SetNrTokensProduced(rep.NrTokensProduced + rep2.NrTokensProduced)
            Else
                rep2.SetFullType(PNMLTransPlaceArc.CombinedTypes(rep.FullType, rep2.FullType))
            End If
            sel.Remove(rep)
            sel.Add(rep2)
            rep.Delete()
        Next

    End Sub

End Class
End Namespace
