' Merges selected transition–place arcs into a matching partner arc. A partner shares the arc's
' place and transition, has a type that can be combined with the arc's type, and coincides with
' the arc. applies only looks for such a pair. apply first records every arc-to-partner pair and
' only then merges them. For each pair, the partner absorbs the selected arc, takes its place in
' the selection, and the selected arc is deleted.
Imports System.Drawing
Imports PNML
Imports System.Collections

Namespace PNMLModifiers
    ''' <summary>
    ''' Replaces arcs with the same source node, and same target node withwith one arc. The arcs geometric positoing may be uneven
    ''' </summary>
    ''' <remarks></remarks>
    ''' 
    Public Class PNMLMergeArcs : Inherits PNMLModifier

#Region " ShortCuts "

        ''' <summary>
        ''' Scans the arcs of the arc's own place and returns the first match, or Nothing. Callers
        ''' treat a result that is the arc itself as no partner.
        ''' </summary>
        Private Shared Function arcToMergeWith(ByVal arc As PNML.PNMLTransPlaceArc) As PNML.PNMLTransPlaceArc
            For Each a As PNML.PNMLTransPlaceArc In arc.placeNode.ConnectingArcs
                If arc.transNode Is a.transNode AndAlso _
                    PNML.PNMLTransPlaceArc.CanCombineTypes(arc.FullType, a.FullType) AndAlso _
                    arc.CoincidesWith(a) Then
                    Return a
                End If
            Next
            Return Nothing
        End Function

#End Region

#Region " METHODS "
#Region " Modifier implementation "
        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean

            For Each elem As PNML.PNMLNetElement In sel
                If TypeOf elem Is PNML.PNMLTransPlaceArc Then
                    Dim arc As PNML.PNMLTransPlaceArc = CType(elem, PNML.PNMLTransPlaceArc)
                    Dim other As PNML.PNMLTransPlaceArc = arcToMergeWith(arc)
                    If other IsNot Nothing AndAlso other IsNot arc Then Return True
                End If
            Next
            Return False

        End Function

        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            ' The pairs are collected before any merging, so that sel is not changed while the
            ' loop above is still enumerating it.
            Dim toBeMerged As New Hashtable
            For Each elem As PNML.PNMLNetElement In sel
                If TypeOf elem Is PNML.PNMLTransPlaceArc Then
                    Dim arc As PNML.PNMLTransPlaceArc = CType(elem, PNML.PNMLTransPlaceArc)
                    Dim other As PNML.PNMLTransPlaceArc = arcToMergeWith(arc)
                    If other IsNot Nothing AndAlso other IsNot arc Then toBeMerged(elem) = other
                End If
            Next
            For Each a As PNML.PNMLTransPlaceArc In toBeMerged.Keys
                Dim b As PNML.PNMLTransPlaceArc = CType(toBeMerged(a), PNML.PNMLTransPlaceArc)
                ' For directed channel arcs the token counts are added together. For example, a
                ' consuming 1 and b consuming 2 leaves b consuming 3. For other arc types the two
                ' types are combined instead.
                If PNML.PNMLTransPlaceArc.IsDirectedChannelType(a.FullType) Then
                    ' because we can be sure that a and b have the same direction (going from the same source node to the same target node),
                    ' the following is correct.
                    b.SetNrTokensConsumed(a.NrTokensConsumed + b.NrTokensConsumed)
                    b.SetNrTokensProduced(a.NrTokensProduced + b.NrTokensProduced)
                Else
                    b.SetFullType(PNML.PNMLTransPlaceArc.CombinedTypes(a.FullType, b.FullType))
                End If
                ' The selection is updated before a is deleted, so the merged arc b stays selected
                ' in a's place.
                sel.Remove(a)
                sel.Add(b)
                a.Delete()
            Next
        End Sub

#End Region

#End Region

    End Class
End Namespace
