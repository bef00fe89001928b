' Decides whether a layout should grow sideways. Without a net only the selection's box counts;
' with a net, net content and selection boxes are summed per axis, e.g. net 100x50 plus selection
' 10x80 gives 110 against 130, so False.
Imports PNML
Imports System.Drawing

Namespace PNMLModifiers
  Public Module LayoutUtilities
    Public Function WiderThanHigh(ByVal sel As IPNMLSelectionRO) As Boolean
      Dim selBB As Rectangle = sel.BoundingBox
      Dim netBB As Rectangle
      If sel.Net Is Nothing Then Return selBB.Width > selBB.Height
      netBB = sel.Net.ContentAsSelection.BoundingBox
      Return netBB.Width + selBB.Width > netBB.Height + selBB.Height
    End Function
  End Module
End Namespace
