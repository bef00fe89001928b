Imports PNML
Imports PNML.Collections
Namespace PNMLModifiers

    ''' <summary>
    ''' interjects a place between two connected transitions in case
    ''' a given SplitDegree is met. This would be easier to implement if we make the result 
    ''' of applying an interjection formulaic. 
    ''' </summary>
    Public Class PNMLPlaceInterjection : Inherits PNMLModifier


        ''' <summary>
        ''' Candidates exclude emitters, collectors and xor transitions, so no xor-split or xor-join
        ''' is altered.
        ''' </summary>
        Private Shared Function allAnds(sel As IPNMLSelection) As IPNMLTransitionsRO
            Dim result As New PNMLTransitions
            For Each t In sel.Transitions
                'Exclude emitter and collector
                If t.IsEmitter Then Continue For
                If t.IsCollector Then Continue For
                If t.IsXor Then Continue For
                result.Add(t)
            Next
            Return result
        End Function

        Protected Overrides Function applies(sel As IPNMLSelectionRO) As Boolean
            'Exclude emitter and collector
            For Each t In sel.Transitions
                'Exclude emitter and collector
                If t.IsEmitter Then Continue For
                If t.IsCollector Then Continue For
                If t.IsXor Then Continue For
                Return True
            Next
        End Function

        Protected Overrides Sub apply(sel As IPNMLSelection)
            'A xor-split or join should not be destroyed, therefore:
            Dim t0 As PNMLTransition = allAnds(sel).Any(rndGen)
            If t0 Is Nothing Then Return
            Dim t0Elems As New PNMLNetElements
            t0Elems.Add(t0)
            ' ts is a copy of t0 in the same container.
            Dim ts As PNMLTransition = DirectCast(t0.Container.CopyFrom(t0Elems).Of(t0), PNMLTransition)
            '      t₀ tₗ = ts
            '           ₗ₁  ∨
            '           ₗ₂  ∨
            '₁₁
            '₁₂
            Dim pureOutputArcs As New PNMLTransPlaceArcs
            For Each oldOutArc In t0.OutputArcs 'for all out flows of t₀ add
                Dim newArc = DirectCast(Connecting.Connect(oldOutArc.placeNode, ts, "outflow").Arcs.One, PNMLTransPlaceArc)
                newArc.SetNrTokensProduced(oldOutArc.NrTokensProduced)
                ' Pure output arcs are collected and deleted after the loop, not while
                ' t0.OutputArcs is being enumerated. Arcs that also consume keep only their
                ' consumption on t0.
                If oldOutArc.NrTokensConsumed = 0 Then
                    pureOutputArcs.Add(oldOutArc)
                Else
                    oldOutArc.SetNrTokensProduced(0)
                End If
            Next
            For Each arc In pureOutputArcs
                arc.Delete()
            Next
            ' Connects t0 to ts and selects the result.
            sel.AddRange(Connecting.Connect(t0, ts, "inflow")) 'inflow selected
        End Sub

    End Class

End Namespace
