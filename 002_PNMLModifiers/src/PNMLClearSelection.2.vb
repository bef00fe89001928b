' Clears the selection, and counts as applicable only when the selection holds at least one
' element.
Imports PNML
Imports PNML.Collections

Namespace PNMLModifiers
Public Class PNMLClearSelection
    Inherits PNMLModifier

#Region "Constructor"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Overrides"
    Protected Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            ' An empty selection has nothing to clear, so the modifier does not apply.
            Return sel.IsEmpty = False
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
        sel.Clear()
    End Sub
#End Region
End Class
End Namespace
