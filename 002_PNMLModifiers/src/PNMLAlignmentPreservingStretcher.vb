' Combines two non-compact one-axis stretchers in a PNMLConditionalOrModifier: a vertical one
' gated by LayoutUtilities.WiderThanHigh, and an ungated horizontal one.
Imports PNML

Namespace PNMLModifiers
    Public Class PNMLAlignmentPreservingStretcher
        Inherits PNMLConditionalOrModifier

        Public Sub New()
            MyBase.New(New IPNMLModifier() {New PNMLSelConditionalModifier(New PNML1DStretcher(True, False), AddressOf LayoutUtilities.WiderThanHigh), _
                                                 New PNML1DStretcher(False, False)})
        End Sub

    End Class
End Namespace
