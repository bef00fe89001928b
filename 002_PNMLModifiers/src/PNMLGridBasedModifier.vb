' Base class for modifiers that need a grid. The GridProvider given to the constructor is invoked
' on every read of Grid, so subclasses get the provider's current grid each time. When the
' provider is Nothing, a grid built from three empty sizes is used instead.
Imports PNML

Namespace PNMLModifiers
Public MustInherit Class PNMLGridBasedModifier
    Inherits PNMLModifier

#Region "Protected Constructor"
    Protected Sub New(ByVal g As GridProvider)
        MyBase.New()
        ' The fallback is assigned first, so a Nothing argument still leaves a provider that can
        ' be invoked.
        _gridProvider = AddressOf dummyGridProvider
        If g IsNot Nothing Then
            _gridProvider = g
        End If
    End Sub
#End Region

#Region "Protected"
    Protected ReadOnly Property Grid() As Drawing.Grid
        Get
            Return _gridProvider.Invoke()
        End Get
    End Property
#End Region

#Region "Private"
    Private Shared Function dummyGridProvider() As Drawing.Grid
        Return New Drawing.Grid(System.Drawing.Size.Empty, System.Drawing.Size.Empty, System.Drawing.Size.Empty)
    End Function

    Private _gridProvider As GridProvider
#End Region
End Class
End Namespace
