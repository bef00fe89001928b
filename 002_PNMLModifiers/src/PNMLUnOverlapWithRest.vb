' Moves the whole selection as one block so that its nodes stop overlapping more than half with
' the net's other nodes. The unselected, non-hollow nodes form the obstacle set. Each selected,
' non-hollow node receives the shift accumulated so far and returns the shift it requires, so the
' last result is the block's shift. apply then offsets every selected element by that shift.
Imports System.Drawing
Imports PNML
Imports PNML.Collections

Namespace PNMLModifiers
Public Class PNMLUnOverlapWithRest
    Inherits PNMLModifier

    Private Shared Function shiftToAvoidOverlap(ByVal sel As IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
        Dim net As PNMLNet = sel.Net
        If net Is Nothing Then Return (False)

        ' Overlapping sel with rest
        Dim copyOfNodes As New PNMLNodes
        For Each n As PNMLNode In net.Nodes
            If n.IsHollow OrElse sel.Contains(n) Then Continue For
            copyOfNodes.Add(n)
        Next
        Dim shift As Point = New Point(0, 0)
        For Each n As PNMLNode In sel.Nodes
            If n.IsHollow Then Continue For
            shift = n.ShiftFurtherDownRightRequiredToAvoidMoreThanHalfOverlapping(copyOfNodes, shift)
        Next
        ' A zero shift means nothing needs to move, so both applies and apply report False, as
        ' they also do when the selection has no net.
        If shift.IsEmpty Then Return False

        ' Now moving all sel to avoid overlapping with the rest totally
        If reallyDoIt Then
            For Each el As PNMLNetElement In sel
                el.Offset(shift.X, shift.Y)
            Next
        End If

        Return (True)
    End Function

    Protected Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            Return shiftToAvoidOverlap(sel, False)
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
        shiftToAvoidOverlap(sel, True)
    End Sub
End Class
End Namespace
