' Same pairing as the alignment-preserving stretcher, but compact: only nodes overlapping the
' selection's margined band get shifted.
Namespace PNMLModifiers
Public Class PNMLCompactStretcher
    Inherits PNMLConditionalOrModifier

    Public Sub New()
        MyBase.New(New IPNMLModifier() {New PNMLSelConditionalModifier(New PNML1DStretcher(True, True), AddressOf LayoutUtilities.WiderThanHigh), _
                               New PNML1DStretcher(False, True)})
    End Sub

End Class
End Namespace
