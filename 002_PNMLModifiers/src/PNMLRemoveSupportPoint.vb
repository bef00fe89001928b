' Removes from each arc the support point whose index the callback reports.
Imports PNML

Namespace PNMLModifiers
  Public Class PNMLRemoveSupportPoint
    Inherits PNMLElementModifier
    Public Sub New(ByVal supportPointer As SupportPointProvider)
      MyBase.New()

      _supportPointer = supportPointer
    End Sub

    Public Overrides Function applies(ByVal elem As PNMLNetElement) As Boolean
      If Not TypeOf elem Is PNMLArc Then Return False
      ' Zero or negative means there is nothing to remove.
      Return _supportPointer(CType(elem, PNMLArc)) > 0
    End Function

    Public Overrides Sub apply(ByVal elem As PNMLNetElement)
      If Not applies(elem) Then Exit Sub
      With CType(elem, PNMLArc)
        ' The callback is asked again here, so it must return the same index as in applies.
        .SupportPoints.RemoveAt(_supportPointer(CType(elem, PNMLArc)))
      End With
    End Sub

    Private _supportPointer As SupportPointProvider
  End Class
End Namespace
