' Adds a minimal workflow to the selection: two places at the origin, joined by Connect with an
' inflow type, with one token placed in the first.
Imports System.Drawing
Imports PNML
Imports PNMLUtilities

Namespace PNMLModifiers
  Public Class PNMLTrivialPWorkflowWithToken
    Inherits PNMLModifier

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      Return True
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      Dim newNet = sel.Net
      ' When there is no net, the places go into a fresh document.
      If sel.Net Is Nothing Then newNet = New PNMLDocument
      Dim p1 = New PNMLPlace(False, False, Point.Empty, PNMLRefOrPlace.DefaultSize, newNet)
      Dim p2 = New PNMLPlace(False, False, Point.Empty, PNMLRefOrPlace.DefaultSize, newNet)
      sel.Add(p1)
      sel.Add(p2)
      sel.AddRange(Connect(p1, p2, "inflow"))
      p1.Marking.Add(New PNMLTokenContent)
    End Sub

  End Class

End Namespace
