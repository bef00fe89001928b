Imports Drawing
Imports PNML
Imports PNML.POINTS
Imports PNML.PNMLNetElement
Imports PNML.Collections
Imports System.Math

Namespace PNMLModifiers

   

  ''' <summary>
  ''' Tries the modifier on each element of sel as its own one-element selection.
  ''' </summary>
  Public Class PNMLEachElementAsSelModifier
    Inherits PNMLModifier
    Public Sub New(ByVal m As IPNMLModifier)
      MyBase.New()
      modifier = m
    End Sub

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      ' if all selection becomes empty then there is no more chances
      ' to make applicable and useful modifications
      Dim selRW2 As PNMLSelection = New PNMLSelection(sel.Net)
      For Each elem As PNMLNetElement In sel
        selRW2.Add(elem) ' adding 
        ' cannot fail since selRW is empty
        If modifier.Applies(selRW2) Then Return True
        selRW2.Clear() ' removing unsuccesfull modifications
      Next
      Return False
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      ' hvis le lader selekctionen være uændret, skal denne gøre det samme
      ' if all selection becomes empty then there is no more chances
      ' to make applicable and useful modifications
      Dim selRW As PNMLSelection = New PNMLSelection(sel.Net)
      ' Iterates over a clone because sel is changed inside the loop.
      For Each elem As PNMLNetElement In sel.Clone
        selRW.Add(elem)
        If modifier.Applies(selRW) Then modifier.Apply(selRW)
        ' Each element is replaced by whatever selRW holds afterwards, even when the modifier did
        ' not apply. Example: if {a} becomes {a, c}, sel gains c.
        sel.Remove(elem)
        sel.AddRange(selRW)
        selRW.Clear() ' removing unsuccesfull modifications
      Next
    End Sub

    Private modifier As IPNMLModifier
  End Class

  ''' <summary>
  ''' Applies the element modifier to every element it accepts. The membership of sel never changes.
  ''' </summary>
  Public Class PNMLEachElementModifier
    Inherits PNMLModifier
    Public Sub New(ByVal elemModifier As PNMLElementModifier)
      MyBase.New()
      _elemModifier = elemModifier
    End Sub

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      For Each elem As PNMLNetElement In sel
        If _elemModifier.applies(elem) Then Return True
      Next
      Return False
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      For Each elem As PNMLNetElement In sel
        If _elemModifier.applies(elem) Then _elemModifier.apply(elem)
      Next
    End Sub

    Private _elemModifier As PNMLElementModifier
  End Class

End Namespace
