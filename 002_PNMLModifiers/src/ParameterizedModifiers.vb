' Composite modifiers that combine member modifiers by control flow. They can pick the first
' applicable member, run all applicable members in order, pick one at random (plain or weighted),
' or restrict the work to a filtered subset. Others repeat passes until a property, a member test
' or an unchanged selection stops them. Members are re-tested just before they run, since earlier
' members may already have changed the selection. The looping modifiers stop only through their
' own tests; none counts passes.
Imports PNMLUtilities
Imports PNML
Imports PNML.extensions
Imports PNML.Collections
Imports PNMLProperties
Imports PNMLModifiers.Collections

Namespace PNMLModifiers
Public Class PNMLConditionalOrModifier : Inherits PNMLCompositeModifier
    Public Sub New(ByVal members As IPNMLModifier())
        MyBase.New(members)
    End Sub

#Region "IPNMLModifier"
    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            For Each _m In Members
                If _m.applies(sel) Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Only the first member in constructor order whose applies is true runs; later members are
    ''' skipped even if they also apply.
    ''' </summary>
    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        For Each _m In Members
            If _m.applies(sel) Then
                _m.Apply(sel)
                Return
            End If
        Next
    End Sub
#End Region
End Class 'PNMLConditionalOrModifier

Public Class PNMLFixedPointModifier : Inherits PNMLCompositeModifier
    Public Sub New(ByVal members As IPNMLModifier())
        MyBase.New(members)
    End Sub

#Region "IPNMLModifier"
    ''' <summary>
    ''' The loop body returns on its first pass, so the answer is the first member's test alone;
    ''' with no members it is False.
    ''' </summary>
    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            For Each _m In Members
                Return _m.applies(sel)
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Each pass runs the members in order and ends the whole loop the moment one does not apply,
    ''' even mid-pass. Example with A then B: A applies and runs, B does not, so the loop stops
    ''' after one pass. It continues only while every member keeps applying.
    ''' </summary>
    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        While applies(sel)
            For Each _m In Members
                If _m.applies(sel) Then
                    _m.Apply(sel)
                Else : Exit While
                End If
            Next
        End While
    End Sub
#End Region
End Class 'PNMLFixedPointModifier

Public Class PNMLIfPropertyHolds : Inherits PNMLCompositeModifier
    Private ReadOnly _property As IPNMLProperty
    Public Sub New(ByVal prop As IPNMLProperty, ByVal members As IPNMLModifier())
        MyBase.New(members)
        _property = prop
    End Sub

#Region "IPNMLModifier"
    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            If Not _property.applies(sel) Then
                Return False
            End If
            For Each _m In Members
                If _m.applies(sel) Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The property is checked once before the pass; each member is then re-tested on the selection
    ''' as left by the members before it, and runs at most once.
    ''' </summary>
    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        If Not applies(sel) Then
            Return
        End If
        For Each _m In Members
            If _m.applies(sel) Then
                _m.Apply(sel)
            End If
        Next
    End Sub
#End Region
End Class 'PNMLIfPropertyHolds

Public Class PNMLRandomModifier : Inherits PNMLCompositeModifier
    Public Sub New(ByVal members As IPNMLModifier())
        MyBase.New(members)
    End Sub

#Region "IPNMLModifier"
    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            For Each _m In Members
                If _m.applies(sel) Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Only members that apply to the current selection are candidates. One of them, chosen through
    ''' rndGen, runs, and none runs when no member applies.
    ''' </summary>
    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        Dim weighted As PNMLIModifiers = New PNMLIModifiers
        For Each _m In Members
            If _m.applies(sel) Then
                weighted.Add(_m)
            End If
        Next
        If weighted.IsEmpty Then
            Return
        End If
        weighted.Any(rndGen).Apply(sel)
    End Sub
#End Region
End Class 'PNMLRandomModifier

Public Class PNMLSelectiveModifier : Inherits PNMLModifier
    Private ReadOnly _modifier As IPNMLModifier
    Private ReadOnly _criterion As PNMLNetElementPredicate
    Public Sub New(ByVal m As IPNMLModifier, ByVal crit As PNMLNetElementPredicate)
        _modifier = m
        _criterion = crit
    End Sub

#Region "IPNMLModifier"
    ''' <summary>
    ''' The inner modifier is tested on the subset of elements that meet the criterion, not on the
    ''' whole selection.
    ''' </summary>
    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            Return _modifier.applies(sel.onlyRW(_criterion))
        End Get
    End Property

    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        If Not applies(sel) Then
            Return
        End If
        ' Handlers are attached after the subset is copied in, so the initial AddRange is not
        ' echoed into sel. After that, the inner modifier's additions and removals on the subset
        ' are forwarded to sel, and clearing the subset goes to RemoveRange rather than clearing
        ' sel. Elements that fail the criterion stay in sel untouched.
        Dim tmpSel As New PNMLObservableSelection(sel.net)
        tmpSel.AddRange(sel.onlyRW(_criterion))
        AddHandler tmpSel.Adding, AddressOf sel.Add
        AddHandler tmpSel.Removing, AddressOf sel.Remove
        AddHandler tmpSel.Clearing, AddressOf sel.RemoveRange
        _modifier.Apply(tmpSel)
    End Sub
#End Region
End Class 'PNMLSelectiveModifier

Public Class PNMLSequentialModifier : Inherits PNMLCompositeModifier
    Public Sub New(ByVal members As IPNMLModifier())
        MyBase.New(members)
    End Sub

#Region "IPNMLModifier"
    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            For Each _m In Members
                If _m.applies(sel) Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Runs every applicable member once, in constructor order; each test sees the changes made by
    ''' the members before it.
    ''' </summary>
    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        For Each _m In Members
            If _m.applies(sel) Then
                _m.Apply(sel)
            End If
        Next
    End Sub
#End Region
End Class 'PNMLSequentialModifier

Public Class PNMLWeightedRandomModifier : Inherits PNMLCompositeModifier
    ''' <summary>
    ''' Weights live in this set, which is filled only through the Weight property; applies and
    ''' apply iterate it, not Members.
    ''' </summary>
    Private ReadOnly _weightedMembers As IPNMLIModifierWeightedSetRWO
    Public Sub New(ByVal members As IPNMLModifier())
        MyBase.New(members)
        _weightedMembers = New PNMLIModifierWeightedSet
    End Sub


#Region "IPNMLModifier"
    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        ' Collects each applicable member with its weight from _weightedMembers; one of them is
        ' then picked through rndGen and applied, and nothing runs when none applies.
        Dim weightedSum As PNMLIModifierWeightedSet = New PNMLIModifierWeightedSet
        For Each _m In _weightedMembers
            If _m.applies(sel) Then
                weightedSum.setWeight(_m, _weightedMembers.Weight(_m))
            End If
        Next
        If weightedSum.IsEmpty Then
            Return
        End If
        Dim selected As IPNMLModifier = weightedSum.Any(rndGen)
        selected.Apply(sel)
    End Sub

    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            For Each _m In _weightedMembers
                If _m.applies(sel) Then Return True
            Next
            Return False
        End Get
    End Property
#End Region

#Region "Membres"
    ''' <summary>
    ''' Default property: reading or writing this modifier's item for m gets or sets the weight of m
    ''' in _weightedMembers.
    ''' </summary>
    Default Public Property Weight(ByVal m As IPNMLModifier) As Double
        Get
            Return _weightedMembers.Weight(m)
        End Get
        Set(ByVal w As Double)
            _weightedMembers.setWeight(m, w)
        End Set
    End Property
#End Region
End Class 'PNMLWeightedRandomModifier

Public Class PNMLWhilePropertyHolds : Inherits PNMLCompositeModifier
    Private ReadOnly _property As IPNMLProperty
    Public Sub New(ByVal prop As IPNMLProperty, ByVal members As IPNMLModifier())
        MyBase.New(members)
        _property = prop
    End Sub

#Region "IPNMLModifier"
    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            If Not _property.applies(sel) Then
                Return False
            End If
            For Each _m In Members
                If _m.applies(sel) Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        ' The property is re-checked only between passes, so a pass completes even if a member
        ' makes it false; the loop ends when the property fails or no member applies.
        While applies(sel)
            For Each _m In Members
                If _m.applies(sel) Then
                    _m.Apply(sel)
                End If
            Next
        End While
    End Sub
#End Region
End Class 'PNMLWhilePropertyHolds

Public Class PNMLUntilPropertyHolds : Inherits PNMLCompositeModifier
    Private ReadOnly _property As IPNMLProperty
    Public Sub New(ByVal prop As IPNMLProperty, ByVal members As IPNMLModifier())
        MyBase.New(members)
        _property = prop
    End Sub

#Region "IPNMLModifier"
    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            ' The inverse of PNMLWhilePropertyHolds: passes repeat while the property does not
            ' hold and some member applies.
            If _property.applies(sel) Then
                Return False
            End If
            For Each _m In Members
                If _m.applies(sel) Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        While applies(sel)
            For Each _m In Members
                If _m.applies(sel) Then
                    _m.Apply(sel)
                End If
            Next
        End While
    End Sub
#End Region
End Class 'PNMLUntilPropertyHolds

Public Class PNMLUntilSameSelectionModifier : Inherits PNMLCompositeModifier
    Public Sub New(ByVal members As IPNMLModifier())
        MyBase.New(members)
    End Sub

    ''' <summary>
    ''' An instance flag, set by the Changed handler while apply runs.
    ''' </summary>
    Private changed As Boolean
    Private Sub isChanged()
        changed = True
    End Sub

#Region "IPNMLModifier"
    ''' <summary>
    ''' As in PNMLFixedPointModifier, only the first member is tested.
    ''' </summary>
    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            For Each _m In Members
                Return _m.applies(sel)
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Members run on an observable copy, and any Changed event during a pass sets the flag; the
    ''' loop ends after the first pass that raises none. The flag is set True before the loop so at
    ''' least one pass runs, and the result then replaces the contents of sel.
    ''' </summary>
    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        Dim tmpSel As New PNMLObservableSelection(sel.net)
        AddHandler tmpSel.Changed, AddressOf Me.isChanged
        tmpSel.AddRange(sel)
        changed = True
        While changed
            changed = False
            For Each _m In Members
                If _m.applies(tmpSel) Then
                    _m.Apply(tmpSel)
                End If
            Next
        End While
        sel.Clear()
        sel.AddRange(tmpSel)
    End Sub
#End Region
End Class 'PNMLUntilSameSelectionModifier
End Namespace
