Imports PNML
Imports PNML.POINTS
Imports PNML.PNMLNetElement
Imports PNML.Collections
Imports System.Math

Namespace PNMLModifiers
  ''' <summary>
  ''' Needs _property to hold and the first member to apply. Then every member that applies at its
  ''' turn runs, unlike PNMLConditionalAndModifier, which stops at the first refusal.
  ''' </summary>
  Public Class PNMLIfPropertyHolds
    Inherits PNMLCompositeModifier

    Public Sub New(ByVal prop As PNMLProperties.IPNMLProperty, ByVal members As IPNMLModifier())
      MyBase.New(members)
      _property = prop
    End Sub

    Protected Overrides Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean
      If Not _property.Applies(sel) Then Return False
      For Each m As PNMLModifiers.IPNMLModifier In Members
        ' Attention executes only the first.
          Return m.Applies(sel)
      Next
      Return False
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      ' in case of anbigous sets of elements PNML assumes that the first
      ' modification, where the preconditions are satisfied, considered done.
      If Not applies(sel) Then Exit Sub
      For Each m As PNMLModifiers.IPNMLModifier In Members
        If m.Applies(sel) Then m.Apply(sel)
      Next
    End Sub

    Private _property As PNMLProperties.IPNMLProperty
  End Class
End Namespace
