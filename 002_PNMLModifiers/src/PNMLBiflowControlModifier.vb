' Converts the selection between biflow arcs and pairs of opposite flows, depending on the two
' flags. When both are allowed, nothing applies. When biflows are forbidden, the work goes to
' PNMLBiflowToOppositeModifier. When opposite flows are forbidden, it goes to PNMLCombineToBiflow.
' The flags can be changed between calls, and each call reads them afresh.
Imports PNML

Namespace PNMLModifiers

    '''<summary>Contrôler la conversion entre biflux et flux contraires</summary>
    Public Class PNMLBiflowControlModifier
        Inherits PNMLModifier

        Private _bi2oppositeModifier As IPNMLModifier = New PNMLBiflowToOppositeModifier
        Private _opposite2biModifier As IPNMLModifier = New PNMLCombineToBiflow

        Private _biflowsAllowed As Boolean = True
        Private _oppositeFlowsAllowed As Boolean = True

        Public Property BiflowsAllowed() As Boolean
            Get
                Return _biflowsAllowed
            End Get
            Set(ByVal Value As Boolean)
                _biflowsAllowed = Value
            End Set
        End Property
        Public Property OppositeFlowsAllowed() As Boolean
            Get
                Return _oppositeFlowsAllowed
            End Get
            Set(ByVal Value As Boolean)
                _oppositeFlowsAllowed = Value
            End Set
        End Property
        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            ' Nothing is forbidden, so there is nothing to convert. When both flags are False,
            ' none of the three tests below matches and the function returns its default, False.
            If _biflowsAllowed AndAlso _oppositeFlowsAllowed Then Return False
            If Not _biflowsAllowed AndAlso _oppositeFlowsAllowed Then Return _bi2oppositeModifier.Applies(sel)
            If _biflowsAllowed AndAlso Not _oppositeFlowsAllowed Then Return _opposite2biModifier.Applies(sel)
        End Function
        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            If _biflowsAllowed AndAlso _oppositeFlowsAllowed Then Exit Sub
            ' Biflows are checked first, so forbidding biflows takes precedence over combining
            ' opposite flows.
            If Not _biflowsAllowed Then
                _bi2oppositeModifier.Apply(sel)
            Else
                _opposite2biModifier.Apply(sel)
            End If
        End Sub
    End Class

End Namespace
