' Wraps another modifier so that the selection ends up holding only the elements that modifier
' added, or stays unchanged if it added nothing.
Imports PNML
Imports PNML.POINTS
Imports PNML.PNMLNetElement
Imports PNML.Collections
Imports System.Math

Namespace PNMLModifiers
  Public Class PNMLAddedOrOriginal
    Inherits PNMLModifier

    Public Sub New(ByVal m As IPNMLModifier)
      MyBase.New()

      modifier = m
    End Sub

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      Return modifier.Applies(sel)
    End Function

    ''' <summary>
    ''' The wrapped modifier runs on a clone, and the original elements are then taken out of it;
    ''' e.g. {A,B} with C added becomes {C}, while pure removals leave {A,B}.
    ''' </summary>
    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      Dim added As IPNMLSelection
      added = sel.Clone
      modifier.Apply(added)
      For Each E As PNMLNetElement In sel
        added.Remove(E)
      Next
      ' Guard keeps the selection from being emptied when nothing new appeared.
      If Not added.IsEmpty Then
        sel.Clear()
        sel.AddRange(added)
      End If
    End Sub

    Private modifier As IPNMLModifier
  End Class
End Namespace
