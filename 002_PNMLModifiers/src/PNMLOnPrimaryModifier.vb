' Runs a wrapped modifier on a one-element selection that holds only the primary element, and
' ignores the selection it is given. An element-level modifier is first wrapped in
' PNMLEachElementModifier.
Imports PNML
Imports PNMLUtilities

Namespace PNMLModifiers
  Public Class PNMLOnPrimaryModifier
    Inherits PNMLModifierWithPrimarySelector
    Protected ReadOnly Property modifier() As IPNMLModifier
      Get
        Return _modifier
      End Get
    End Property
    Sub New(ByVal m As IPNMLModifier, ByVal primarySelector As PNMLNetElementProvider)
      MyBase.New(primarySelector)
      _modifier = m
    End Sub
    Sub New(ByVal em As PNMLElementModifier, ByVal primarySelector As PNMLNetElementProvider)
      Me.New(New PNMLEachElementModifier(em), primarySelector)
    End Sub
    ''' <summary>
    ''' Builds a fresh selection in the primary's container on each read, so applies and apply each
    ''' invoke the selector again. Returns Nothing when there is no primary.
    ''' </summary>
    Protected ReadOnly Property primarySelection() As IPNMLSelection
      Get
        Dim res As PNMLNetElement = Primary()
        If res Is Nothing Then Return Nothing
        Dim resSel As New PNMLSelection(res.Container)
        resSel.Add(res)
        Return resSel
      End Get
    End Property
    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      Dim primSel = primarySelection
      If primSel Is Nothing Then Return False
      Return modifier.Applies(primSel)
    End Function
    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      ' Re-testing here stops a missing primary from reaching the wrapped modifier as Nothing.
      If Not applies(sel) Then Return
      modifier.Apply(primarySelection)
    End Sub
    Private ReadOnly _modifier As IPNMLModifier

  End Class
End Namespace
