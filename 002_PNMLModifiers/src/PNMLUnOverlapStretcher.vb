' Wraps a PNMLCompactStretcher in a PNMLSelectiveModifier filtered by IsNode, and wraps that in a
' PNMLEachElementAsSelModifier. applies and apply simply delegate to this one shared instance.
Imports PNML

Namespace PNMLModifiers
Public Class PNMLUnoverlapStretcher
    Inherits PNMLModifier

    Private Shared ReadOnly theModifier As New PNMLEachElementAsSelModifier(New PNMLSelectiveModifier(New PNMLCompactStretcher, AddressOf IsNode))

    Private Shared Function IsNode(ByVal elem As PNMLNetElement) As Boolean
        Return TypeOf (elem) Is PNMLNode
    End Function

    Protected Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            Return theModifier.Applies(sel)
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
        theModifier.Apply(sel)
    End Sub
End Class
End Namespace
