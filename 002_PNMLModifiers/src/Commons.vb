' Basic building blocks for modifiers. One base fetches a primary net element through a delegate.
' Other modifiers gate a wrapped modifier on an empty net, do nothing but give a fixed applies
' answer, or run an inner modifier on the primary element instead of the given selection. The
' primary is fetched anew on each access, so the delegate decides which element each call works
' on.
Imports PNML
Imports PNMLProperties

Namespace PNMLModifiers
Public MustInherit Class PNMLModifierWithPrimarySelector : Inherits PNMLModifier
    Protected _primarySelector As PNMLNetElementProvider
    Protected ReadOnly Property Primary As PNMLNetElement
        Get
            ' With no selector set, Primary is Nothing, which the subclasses below treat as
            ' does-not-apply.
            If _primarySelector Is Nothing Then
                Return Nothing
            End If
            Return _primarySelector()
        End Get
    End Property

    Protected Sub New(ByVal primarySelector As PNMLNetElementProvider)
        _primarySelector = primarySelector
    End Sub
End Class 'PNMLModifierWithPrimarySelector

#Region "SelConditional"
'the first object on the base we access to with this
Public Class PNMLInitialModifier : Inherits PNMLSelConditionalModifier
    ''' <summary>
    ''' True when the selection has no net or its net is empty, so the wrapped modifier runs only on
    ''' a blank net.
    ''' </summary>
    Private Shared Function netIsEmpty(ByVal sel As IPNMLSelectionRO) As Boolean
        If sel.Net IsNot Nothing AndAlso Not sel.net.isEmpty Then
            Return False
        End If
        Return True
    End Function
    Public Sub New(ByVal m As IPNMLModifier)
        MyBase.New(m, AddressOf netIsEmpty)
    End Sub
End Class 'PNMLInitialModifier

#End Region

'this does nothing on the selected elements
Public Class PNMLNonModifier : Inherits PNMLModifier
    Private ReadOnly _applies As Boolean
    Public Sub New(ByVal applies As Boolean)
        _applies = applies
    End Sub

    ''' <summary>
    ''' Answers the constructor flag whatever the selection; apply leaves the selection unchanged
    ''' either way.
    ''' </summary>
    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            Return _applies
        End Get
    End Property

    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)

    End Sub
End Class 'PNMLNonModifier

Public Class PNMLOnPrimaryModifier : Inherits PNMLModifierWithPrimarySelector
    Private ReadOnly _modifier As IPNMLModifier
    Protected ReadOnly Property modifier As IPNMLModifier
        Get
            Return _modifier
        End Get
    End Property

    ''' <summary>
    ''' Builds a new one-element selection in the primary element's container on every read, so
    ''' applies and apply each call the selector and each gets its own selection.
    ''' </summary>
    Protected ReadOnly Property primarySelection As IPNMLSelection
        Get
            Dim elem As PNMLNetElement = Me.Primary
            If elem Is Nothing Then
                Return Nothing
            End If
            Dim Selection As New PNMLSelection(elem.Container)
            Selection.Add(elem)
            Return Selection
        End Get
    End Property

    Public Sub New(ByVal m As IPNMLModifier, ByVal primarySelector As PNMLNetElementProvider)
        MyBase.New(primarySelector)
        _modifier = m
    End Sub
    ''' <summary>
    ''' The element modifier is wrapped in PNMLEachElementModifier, so it runs on the primary
    ''' element only if that element meets its condition.
    ''' </summary>
    Public Sub New(ByVal em As PNMLElementModifier, ByVal primarySelector As PNMLNetElementProvider)
        Me.New(New PNMLEachElementModifier(em), primarySelector)
    End Sub

    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            Dim Selection As IPNMLSelection = Me.primarySelection
            If Selection Is Nothing Then
                Return False
            End If
            Return modifier.applies(Selection)
        End Get
    End Property

    ''' <summary>
    ''' The incoming selection goes only to applies, which ignores it; the inner modifier's changes
    ''' land on a fresh primary selection and are not copied back into sel.
    ''' </summary>
    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        If Not applies(sel) Then
            Return
        End If
        modifier.Apply(Me.primarySelection)
    End Sub
End Class 'PNMLOnPrimaryModifier

Public Class PNMLTestedOnPrimaryModifier : Inherits PNMLOnPrimaryModifier
    Public Sub New(ByVal m As IPNMLModifier, ByVal primarySelector As PNMLNetElementProvider)
        MyBase.New(m, primarySelector)
    End Sub

#Region "IPNMLModifier"
    ''' <summary>
    ''' Keeps the primary-based applies test inherited from PNMLOnPrimaryModifier, but runs the
    ''' inner modifier on the incoming selection and does not check applies itself.
    ''' </summary>
    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        modifier.Apply(sel)
    End Sub
#End Region
End Class 'PNMLTestedOnPrimaryModifier
End Namespace
