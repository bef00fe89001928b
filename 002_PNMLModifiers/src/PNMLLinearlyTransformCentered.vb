' Applies the base matrix about the selection's center instead of the origin: a copy is wrapped in
' translations to and back from that center, used once, then disposed.
Imports System.Drawing

Namespace PNMLModifiers
Public Class PNMLLinearlyTransformCentered
    Inherits PNMLLinearlyTransform

    Public Sub New(ByVal t As Drawing2D.Matrix)
        MyBase.new(t)
    End Sub

    Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)

        Dim m As Drawing2D.Matrix = Me.matrix.Clone()
        Dim center As Point = sel.Center
        m.Translate(-center.X, -center.Y, Drawing2D.MatrixOrder.Prepend)
        m.Translate(center.X, center.Y, Drawing2D.MatrixOrder.Append)

        MyBase.transform(sel, m)
        m.Dispose()
    End Sub
End Class
End Namespace
