' Hides the primary element from a wrapped modifier. applies tests a clone of the selection with
' the primary removed. apply removes the primary from the real selection before delegating, so the
' primary also stays out of that selection afterwards.
Imports PNML
Imports PNML.Collections
Imports PNMLUtilities

Namespace PNMLModifiers
  Partial Public Class PNMLWithDeselectedPrimaryModifier
    Inherits PNMLModifierWithPrimarySelector
    Protected ReadOnly Property modifier() As IPNMLModifier
      Get
        Return _modifier
      End Get
    End Property
    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      Dim filteredSel = sel.Clone
      DirectCast(filteredSel, IPNMLNetElementsWO).Remove(Me.Primary)
      Return modifier.Applies(filteredSel)
    End Function
    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      If Not applies(sel) Then Return
      sel.Remove(Me.Primary)
      modifier.Apply(sel)
    End Sub
  End Class
End Namespace
