Imports PNMLUtilities
Imports PNML
Imports PNML.extensions
Imports PNML.Collections
Imports PNMLProperties

Namespace PNMLModifiers
''' <summary>
''' Applies the modifier to each element as its own one-element selection, and puts the result in
''' place of that element.
''' </summary>
Public Class PNMLEachElementAsSelModifier : Inherits PNMLModifier
    Private ReadOnly modifier As IPNMLModifier
    Public Sub New(ByVal m As IPNMLModifier)
        modifier = m
    End Sub

    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            Dim tmpSel As New PNMLSelection(sel.net)
            For Each el In sel
                tmpSel.Add(el)
                If modifier.applies(tmpSel) Then
                    Return True
                End If
                tmpSel.Clear()
            Next
            Return False
        End Get
    End Property

    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        Dim tmpSel As New PNMLSelection(sel.net)
        For Each el In sel.Clone
            tmpSel.Add(el)
            If modifier.applies(tmpSel) Then
                modifier.Apply(tmpSel)
            End If
            ' Remove comes before AddRange, so the element stays selected when the modifier's
            ' result still contains it.
            sel.Remove(el)
            sel.AddRange(tmpSel)
            tmpSel.Clear()
        Next
    End Sub
End Class 'PNMLEachElementAsSelModifier

'here the element modifier are applied to each element (however the condition for applying is 
' true if at least one element in a selection satisfies the condition)
Public Class PNMLEachElementModifier : Inherits PNMLModifier
    Private ReadOnly _elemModifier As PNMLElementModifier
    Public Sub New(ByVal elemModifier As PNMLElementModifier)
        _elemModifier = elemModifier
    End Sub

    ''' <summary>
    ''' True if at least one element qualifies; apply then touches only the qualifying elements.
    ''' </summary>
    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            'one element modifier with the has the currect yes value in its element, is the condition for applying
            For Each el In sel
                If _elemModifier.applies(el) Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        'we apply to all the objects in the selection that satisfy the condition
        For Each el In sel
            If _elemModifier.applies(el) Then
                _elemModifier.apply(el)
            End If
        Next
    End Sub
End Class 'PNMLEachElementModifier


Public Class PNMLSelConditionalModifier : Inherits PNMLModifier
    Private ReadOnly modifier As IPNMLModifier
    Private ReadOnly criterion As PNMLSelectionPredicate
    Public Sub New(ByVal m As IPNMLModifier, ByVal crit As PNMLSelectionPredicate)
        modifier = m
        criterion = crit
    End Sub

    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            If Not criterion(sel) Then
                Return False
            End If
            If Not modifier.applies(sel) Then
                Return False
            End If
            Return True
        End Get
    End Property

    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        ' Only the criterion is checked here. The modifier runs without its own applies test.
        If criterion(sel) Then
            modifier.Apply(sel)
        End If
    End Sub
End Class 'PNMLSelConditionalModifier
End Namespace
