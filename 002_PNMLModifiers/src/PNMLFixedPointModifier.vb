Imports PNML
Imports PNML.PNMLNetElement

Namespace PNMLModifiers
  Public Class PNMLFixedPointModifier
    Inherits PNMLCompositeModifier

    Public Sub New(ByVal members As IPNMLModifier())
      MyBase.New(members)
    End Sub

    ''' <summary>
    ''' Applies when the first member applies.
    ''' </summary>
    ''' <param name="sel">the selection</param>
    ''' <returns>Returns true if the first member applies to the selection.</returns>
    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      For Each m As IPNMLModifier In Members
        Return m.Applies(sel) ' only the first is checked
      Next
      Return False ' the empty case
    End Function

    ''' <summary>
    ''' Repeats the whole member sequence while the first member applies. A round ends the loop as
    ''' soon as any member does not apply, so stopping relies on the members eventually doing that.
    ''' </summary>
    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      While applies(sel)
        For Each m As IPNMLModifier In Members
          ' we must check if there are open places first ...
          If Not m.Applies(sel) Then Exit Sub
          m.Apply(sel)
        Next
      End While
    End Sub

  End Class
End Namespace
