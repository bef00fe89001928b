' Abstract bases for modifiers. Every modifier answers applies on a read-only selection, and apply
' changes a selection in place; Execute wraps apply around a clone. The composite base holds
' member modifiers in constructor order for subclasses to iterate.
Imports PNML
Imports PNMLUtilities
Imports PNMLProperties
Imports PNMLModifiers.Collections

Namespace PNMLModifiers
Public MustInherit Class PNMLModifier
    Implements IPNMLModifier

    ''' <summary>
    ''' One random generator shared by every modifier instance and used by the random composites.
    ''' </summary>
    Protected Shared ReadOnly Property rndGen As IUniform01RandomGenerator = New Uniform01RandomGenerator
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Cloning first leaves the caller's read-only selection as it was; the result is the modified
    ''' clone.
    ''' </summary>
    Protected Function Execute(ByVal sel As IPNMLSelectionRO) As IPNMLSelection Implements IPNMLModifier.Execute
        Dim sel2 As IPNMLSelection = sel.Clone
        apply(sel2)
        Return sel2
    End Function
#Region "IPNMLModifier"
    Protected MustOverride Overloads ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean Implements IPNMLModifier.applies
    Protected MustOverride Overloads Sub apply(ByVal sel As IPNMLSelection) Implements IPNMLModifier.apply
#End Region
End Class 'PNMLModifier

Public MustInherit Class PNMLCompositeModifier
    Inherits PNMLModifier

    Private ReadOnly _members As IPNMLIModifiersCountableRWO
    Public ReadOnly Property Members As IPNMLIModifiersCountableRO
        Get
            Return _members
        End Get
    End Property

    Protected Sub New(ByVal members As IPNMLModifier())
        _members = New PNMLIModifiers
        For Each m In members
            _members.Add(m)
        Next
    End Sub
End Class 'PNMLCompositeModifier
End Namespace
