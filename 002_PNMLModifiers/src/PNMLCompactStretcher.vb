' Same combination as the alignment-preserving stretcher, except that both stretchers run in
' compact mode and push only elements passing their edge filters.
Imports PNML

Namespace PNMLModifiers
    Public Class PNMLCompactStretcher
        Inherits PNMLConditionalOrModifier

        Public Sub New()
            MyBase.New(New IPNMLModifier() {New PNMLSelConditionalModifier(New PNML1DStretcher(True, True), AddressOf LayoutUtilities.WiderThanHigh), _
                                                 New PNML1DStretcher(False, True)})
        End Sub

    End Class
End Namespace
