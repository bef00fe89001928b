Imports System.Drawing
Imports System.Math

Namespace PNMLModifiers
    ''' <summary>
    ''' A Modifier to move all the nodes of the selection a bit
    ''' into an optimized position according to the positions of the other nodes of the net.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PNMLSpringStep : Inherits PNMLModifier
        Dim _idealDist As Single, _stepFactor As Single

        ''' <summary>
        ''' </summary>
        ''' <param name="idealDist">The length of resting springs (for arcs not 
        ''' connecting meanwhile)</param>
        ''' <param name="stepFactor">The ratio of 'force' to distance between the 
        ''' eminent equilibrium state. i.e. the factor by which equilibrim is 
        ''' approached during one such step.</param>
        ''' <remarks></remarks>
        Sub New(ByVal idealDist As Single, ByVal stepFactor As Single)
            _idealDist = idealDist
            ' stepFactor is clamped to (0, 1]. For example, 2 becomes 1, and 0 or -0.5 becomes
            ' Single.Epsilon, the smallest positive Single.
            _stepFactor = Max(Single.Epsilon, Min(stepFactor, 1))
        End Sub

        ''' <summary>
        ''' This tests if the modifier applies.
        ''' </summary>
        ''' <param name="sel">The selection in question.</param>
        ''' <returns> True iff there is at least one node in the selection which 
        ''' after being applied to would change its position.</returns>
        ''' <remarks></remarks>
        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) _
                                                                    As Boolean
            Return springStep(sel, False)
        End Function

        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            springStep(sel, True)
        End Sub

        Private Function springStep(ByVal sel As PNML.IPNMLSelectionRO, _
                                    ByVal reallyDoIt As Boolean) As Boolean
            Dim selectedNodes As PNML.Collections.IPNMLNodesCountableRO = sel.Nodes
            Dim allNodes As PNML.Collections.IPNMLNodeEnumerable = sel.Net.Nodes
            Dim applied As Boolean = False
            ' Nodes move one at a time, so later nodes in the same step see the already moved
            ' positions of earlier ones.
            For Each n As PNML.PNMLNode In selectedNodes
                Dim forceX As Double = 0 'both together define the resting force on node n.
                Dim forceY As Double = 0
                For Each other As PNML.PNMLNode In allNodes
                    If other Is n Then Continue For
                    'numerical math: the force is the difference from an ideal distance.
                    Dim dir As PointF = New PointF(other.cX - n.cX, other.cY - n.cY)
                    Dim dist As Double = Sqrt(dir.X ^ 2 + dir.Y ^ 2)
                    ' A pair already at the ideal distance adds no force.
                    If dist = _idealDist Then Continue For
                    ' Farther nodes only attract when an arc links them. Closer nodes always
                    ' repel.
                    If dist > _idealDist AndAlso Not n.AnArcExistsBetween(other) Then Continue For
                    Dim deltaDist As Double = dist - _idealDist
                    ' Coincident centers would divide by zero. dir is then (0, 0), so such a pair
                    ' adds no force.
                    If dist = 0 Then
                        forceX += dir.X
                        forceY += dir.Y
                        Continue For
                    End If
                    ' Each pair adds (dist - ideal) * stepFactor along the unit direction. For
                    ' example, ideal 50, dist 30 and factor 0.5 give -10, that is 10 away from the
                    ' other node.
                    forceX += deltaDist * _stepFactor * dir.X / dist
                    forceY += deltaDist * _stepFactor * dir.Y / dist
                Next
                'correct and/or move the node.
                Dim shift As Point = New Point(Convert.ToInt32(Min(forceX * _stepFactor, Int32.MaxValue)), _
                                               Convert.ToInt32(Min(forceY * _stepFactor, Int32.MaxValue)))
                ' The force is scaled by stepFactor again and rounded to whole units. A node whose
                ' shift is under 1 in both axes stays put, which is how the relaxation comes to
                ' rest.
                If Abs(shift.X) >= 1 OrElse Abs(shift.Y) >= 1 Then
                    If Not reallyDoIt Then Return True
                    applied = True
                    n.Offset(shift.X, shift.Y)
                End If
            Next

            Return applied
        End Function
    End Class
End Namespace
