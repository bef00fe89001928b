Imports PNML
Imports System.Math

Namespace PNMLModifiers
  ''' <summary>
  ''' Ignores the given selection and runs the modifier on a one-element selection holding the
  ''' provider's current element. sel itself is never changed.
  ''' </summary>
  Public Class PNMLOnPrimaryModifier
    Inherits PNMLModifierWithPrimarySelector

    Public Sub New(ByVal m As IPNMLModifier, ByVal primarySelector As PNMLNetElementProvider)
      MyBase.New(primarySelector)

      _modifier = m
    End Sub

    Public Sub New(ByVal em As PNMLElementModifier, ByVal primarySelector As PNMLNetElementProvider)
      Me.New(New PNMLEachElementModifier(em), primarySelector)
    End Sub

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      ' there is no way in which we can have an empty selection here
      ' but we have to check that the modifier applies
      Dim primSel As IPNMLSelection = primarySelection
      If primSel Is Nothing Then Return False
      Return modifier.Applies(primSel)
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      ' Do nothing if modification does not apply
      If Not applies(sel) Then Exit Sub
      ' primarySelection invokes the provider again here, so it must return the same element it
      ' returned during the applies check.
      modifier.Apply(primarySelection)
    End Sub
    ' The modification is interchangeable with
    ' select first then modifier.Apply(sel)

    Protected ReadOnly Property modifier() As IPNMLModifier
      Get
        Return _modifier
      End Get
    End Property
    Protected ReadOnly Property primarySelection() As IPNMLSelection
      Get
        Dim prim As PNMLNetElement = Primary
        If prim Is Nothing Then Return Nothing
        Dim sel As PNMLSelection = New PNMLSelection(prim.Container)
        sel.Add(prim)
        Return sel
      End Get
    End Property

    Private _modifier As IPNMLModifier
  End Class
End Namespace
