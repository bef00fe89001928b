' Two linear transforms of a selection, both built on the base class's matrix and its shared
' transform routine. The centered variant wraps the matrix in translations so that it acts about
' the selection's centre. The centers variant passes the matrix unchanged, with False as the last
' argument.
Imports System.Drawing
Imports PNML

Namespace PNMLModifiers
Public Class PNMLLinearlyTransformCentered
    Inherits PNMLLinearlyTransform

    Public Sub New(ByVal t As System.Drawing.Drawing2D.Matrix)
        MyBase.New(t)
    End Sub

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
        ' Works on a clone so the stored matrix is left unchanged between uses; the clone is
        ' disposed at the end.
        Dim t As System.Drawing.Drawing2D.Matrix = MyBase.Matrix.Clone()
        Dim c As Point = sel.Center
        ' Prepending and then appending gives translate(-c), then M, then translate(+c). For
        ' example, a 2x scale about centre (100,50) keeps (100,50) fixed and sends (110,50) to
        ' (120,50).
        t.Translate(-c.X, -c.Y, System.Drawing.Drawing2D.MatrixOrder.Prepend)
        t.Translate(c.X, c.Y, System.Drawing.Drawing2D.MatrixOrder.Append)          'restoring the selection center to its original location
        PNMLLinearlyTransform.transform(sel, t, True)
        t.Dispose()
    End Sub
End Class


Public Class PNMLLinearlyTransformCenters
    Inherits PNMLLinearlyTransform

    Public Sub New(ByVal t As System.Drawing.Drawing2D.Matrix)
        MyBase.New(t)
    End Sub

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
        If Not Me.Applies(sel) Then Return
        PNMLLinearlyTransform.transform(sel, Me.Matrix, False)
    End Sub
End Class
End Namespace
