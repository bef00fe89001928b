Imports PNML
Imports PNML.PNMLNetElement
Imports PNML.Collections

Namespace PNMLModifiers

''' <summary>
''' Runs the wrapped modifier only on the elements of sel that satisfy criterion.
''' </summary>
Public Class PNMLSelectiveModifier
  Inherits PNMLModifier

  Public Sub New(ByVal m As IPNMLModifier, ByVal crit As PNMLNetElementPredicate)
    MyBase.New()

    modifier = m
    criterion = crit
  End Sub

  Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
    Return modifier.Applies(sel.OnlyRW(criterion))
  End Function

  Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
    ' hvis modifier lader selekctionen være uændret, skal denne gøre det samme
    If Not applies(sel) Then Exit Sub
    Dim selRW As PNMLObservableSelection = New PNMLObservableSelection(sel.Net)
    selRW.AddRange(sel.OnlyRW(criterion))
    ' The handlers are attached after AddRange, so the initial filling is not echoed back into
    ' sel. Later adds, removes and clears are.
    AddHandler selRW.Adding, AddressOf sel.Add
    AddHandler selRW.Removing, AddressOf sel.Remove
    AddHandler selRW.Clearing, AddressOf sel.RemoveRange
    ' OBS! kun elementer i sel.OnlyRW(criterion) kan blive lagt til eller fjernet
    modifier.Apply(selRW)
  End Sub

  Private modifier As IPNMLModifier
  Private criterion As PNMLNetElementPredicate

End Class

End Namespace
