' Performs one step of a spring layout, moving the selected nodes relative to every node in the
' net. For each selected node it sums a push or pull along the line to each other node, in
' proportion to how far their centre distance misses the ideal distance. It then moves the node by
' the rounded sum. Nodes move one at a time, so later nodes see earlier ones at their new
' positions. applies runs the same computation without moving anything and stops at the first node
' that would move.
Imports System.Drawing
Imports PNML
Imports PNML.Collections

Namespace PNMLModifiers
Public Class PNMLSpringStep
    Inherits PNMLModifier

    Public Sub New(ByVal idealDist As Single, ByVal stepFactor As Single)
        MyBase.New()
        _idealDist = idealDist
        ' Clamps the step factor into (0, 1]: 5 becomes 1, and 0 or a negative value becomes
        ' Single.Epsilon.
        _stepFactor = Math.Max(Single.Epsilon, Math.Min(stepFactor, 1))
    End Sub

    Protected Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            Return springStep(sel, False)
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
        springStep(sel, True)
    End Sub

    Private Function springStep(ByVal sel As IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
        Dim nodes As IPNMLNodesCountableRO = sel.Nodes
        Dim allNodes As IPNMLNodeEnumerable = sel.Net.Nodes
        Dim answer As Boolean = False
        For Each n As PNML.PNMLNode In nodes
            Dim toMove As Point
            Dim forceX As Double = 0
            Dim forceY As Double = 0
            For Each n2 As PNML.PNMLNode In allNodes
                If n2 Is n Then Continue For
                Dim delta As New PointF(n2.cX - n.cX, n2.cY - n.cY)
                Dim distance As Double = Math.Sqrt(Math.Pow(delta.X, 2) + Math.Pow(delta.Y, 2))
                If distance = _idealDist Then Continue For
            ' Coincident centers have no direction, so such a pair adds no force.
            If distance = 0 Then Continue For
                ' A node farther than the ideal distance pulls only when an arc joins the pair; a
                ' closer node always pushes, whether connected or not.
                If distance > _idealDist AndAlso Not n.AnArcExistsBetween(n2) Then Continue For
                Dim missedDistance As Double = distance - _idealDist
                ' The step factor is applied here and again below, so the move scales with its
                ' square. For example, with ideal 100, a connected node 150 to the right and
                ' factor 0.5, the force is 50 × 0.5 = 25, and the move is 25 × 0.5 = 12.5, which
                ' Convert.ToInt32 rounds to 12.
                forceX += missedDistance * _stepFactor * delta.X / distance
                forceY += missedDistance * _stepFactor * delta.Y / distance
            Next
            toMove = New Point(Convert.ToInt32(forceX * _stepFactor), Convert.ToInt32(forceY * _stepFactor))
            ' Moves under one unit on both axes are skipped; since Convert.ToInt32 rounds half to
            ' even, a move of 0.5 already becomes 0.
            If Math.Abs(toMove.X) < 1 AndAlso Math.Abs(toMove.Y) < 1 Then Continue For
            If Not reallyDoIt Then Return True
            answer = True
            n.Offset(toMove.X, toMove.Y)
        Next
        Return answer
    End Function


    Private _idealDist As Single
    Private _stepFactor As Single
End Class
End Namespace
