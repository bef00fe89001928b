' Combines four PNMLConnectHereWithType modifiers, which all share one primary selector, into a
' single connect action. Each differs only in the arc type it creates: "inflow", "outflow", "R" or
' "U". When the primary element is a PNMLProcess, only the inflow and U modifiers are used;
' otherwise only the outflow and R ones. The action applies when at least one of the chosen pair
' can connect something in the selection.
Namespace PNMLModifiers
    Public Class PNMLConnectHere : Inherits PNMLModifierWithPrimarySelector
        Dim _inflowModifier As PNMLConnectHereWithType
        Dim _outflowModifier As PNMLConnectHereWithType
        Dim _rModifier As PNMLConnectHereWithType
        Dim _uModifier As PNMLConnectHereWithType

#Region " Constructors "
        Public Sub New(ByVal primarySelector As PNML.PNMLNetElementProvider)
            MyBase.new(primarySelector)
            _inflowModifier = New PNMLConnectHereWithType(primarySelector, "inflow")
            _outflowModifier = New PNMLConnectHereWithType(primarySelector, "outflow")
            _rModifier = New PNMLConnectHereWithType(primarySelector, "R")
            _uModifier = New PNMLConnectHereWithType(primarySelector, "U")
        End Sub
#End Region

#Region " METHODS "

        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
            Dim prim As PNML.PNMLNetElement = Primary()
            If prim Is Nothing Then Return False

            ' A process primary is paired with inflow and U arcs; any other primary is paired with
            ' outflow and R arcs.
            If TypeOf prim Is PNML.PNMLProcess Then
                If _inflowModifier.Applies(sel) = False AndAlso _uModifier.Applies(sel) = False Then Return False
                Return True
            Else
                If _outflowModifier.Applies(sel) = False AndAlso _rModifier.Applies(sel) = False Then Return False
                Return True
            End If

        End Function

        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)

            If applies(sel) = False Then Exit Sub

            ' addedarcs is taken from sel before either Apply runs. The second modifier works on
            ' it, and its results are merged back into sel at the end.
            Dim addedarcs As PNML.IPNMLSelection = sel.Clone

            If TypeOf Primary() Is PNML.PNMLProcess Then
                _inflowModifier.Apply(sel)
                _uModifier.Apply(addedarcs)
            Else
                _outflowModifier.Apply(sel)
                _rModifier.Apply(addedarcs)
            End If

            sel.AddRange(addedarcs)

        End Sub
#End Region

    End Class
End Namespace
