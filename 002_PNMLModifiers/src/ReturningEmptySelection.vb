' Modifiers whose applies test is a dry run: apply is performed on a clone, and the modifier
' applies only when that leaves the clone empty.
Imports PNMLUtilities
Imports PNML
Imports PNML.extensions
Imports PNML.Collections
Imports PNMLProperties

Namespace PNMLModifiers
Public MustInherit Class ReturningEmptySelection : Inherits PNMLModifier
    Public Sub New()
    End Sub

    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            Dim tmpsel As IPNMLSelection = sel.Clone
            apply(tmpsel)
            Return tmpsel.isEmpty
        End Get
    End Property
End Class 'ReturningEmptySelection
End Namespace
