' Pairs a vertical PNML1DStretcher, gated by LayoutUtilities.WiderThanHigh, with a horizontal one,
' both able to shift any other node of the net.
Namespace PNMLModifiers
Public Class PNMLAlignmentPreservingStretcher
    Inherits PNMLConditionalOrModifier

    Public Sub New()
        MyBase.New(New IPNMLModifier() {New PNMLSelConditionalModifier(New PNML1DStretcher(True, False), AddressOf LayoutUtilities.WiderThanHigh), _
                                      New PNML1DStretcher(False, False)})
    End Sub

End Class
End Namespace
