' Connects the primary element to the selection using two arc types, chosen by the primary's kind:
' a process gets "inflow" and "U" arcs, and any other element gets "outflow" and "R" arcs. Four
' single-type connectors, built in the constructor from the same primary selector, do the checking
' and the work. apply runs one connector on the selection and the other on a clone of it, then
' merges the clone's results back into the selection.
Imports PNML

Namespace PNMLModifiers
Public Class PNMLConnectHere
    Inherits PNMLModifierWithPrimarySelector

#Region "Constructor"
    Public Sub New(ByVal primarySelector As PNMLNetElementProvider)
        MyBase.New(primarySelector)
        _inflowModifier = New PNMLConnectHereWithType(primarySelector, "inflow")
        _outflowModifier = New PNMLConnectHereWithType(primarySelector, "outflow")
        _rModifier = New PNMLConnectHereWithType(primarySelector, "R")
        _uModifier = New PNMLConnectHereWithType(primarySelector, "U")
    End Sub
#End Region

#Region "Override"
    Protected Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            Dim elem As PNMLNetElement = Me.Primary
            If elem Is Nothing Then Return False

            ' A process primary still applies when only one of its two arc types can connect; the
            ' same holds for the outflow/R pair below.
            If TypeOf (elem) Is PNMLProcess Then
                'can connect as 'i' or as 'u'?
                If Not _inflowModifier.Applies(sel) AndAlso Not _uModifier.Applies(sel) Then Return False

                'good to go
                Return True
            End If
            'can connect as 'o' or as 'r'?
            If Not _outflowModifier.Applies(sel) AndAlso Not _rModifier.Applies(sel) Then Return False

            'good to go
            Return True

        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
        If Not (Me.applies(sel)) Then Return

        'Connect as 'i' and 'u', or as 'o' and 'r'
        Dim sel2 As IPNMLSelection = sel.Clone()
        If TypeOf (Me.Primary) Is PNMLProcess Then
            _inflowModifier.Apply(sel)
            _uModifier.Apply(sel2)
        Else
            _outflowModifier.Apply(sel)
            _rModifier.Apply(sel2)
        End If

        ' Merges whatever the second connector added to its clone back into sel, so sel ends
        ' holding the results of both arc types.
        sel.AddRange(sel2)

    End Sub
#End Region

    Private _inflowModifier As PNMLConnectHereWithType
    Private _outflowModifier As PNMLConnectHereWithType
    Private _rModifier As PNMLConnectHereWithType
    Private _uModifier As PNMLConnectHereWithType

End Class
End Namespace
