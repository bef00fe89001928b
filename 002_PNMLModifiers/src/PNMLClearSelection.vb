Imports PNML

Namespace PNMLModifiers
    ''' <summary>
    ''' An editor 'Clears' a selection by... unselecting it.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PNMLClearSelection : Inherits PNMLModifier
#Region " METHODS "

#Region " Modifier implementation "
        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
            ' Clearing an empty selection changes nothing, so the modifier applies only when
            ' something is selected.
            Return sel.isEmpty = False
        End Function

        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            sel.Clear()
        End Sub
#End Region

#End Region
    End Class

End Namespace
