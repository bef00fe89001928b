' Two variants of PNMLLinearlyTransform. The centered one surrounds the matrix with translations
' to and from the selection's center, so a scale or rotation acts about that center. For example,
' doubling about (10,10) maps (12,10) to (14,10). The centers variant re-checks applies, then
' applies the matrix unchanged with the False flag.
Imports PNML

Namespace PNMLModifiers
    '''<summary>transformer linéaire par rapport au centre</summary>
    Public Class PNMLLinearlyTransformCentered
        Inherits PNMLLinearlyTransform

        Public Sub New(ByVal t As System.Drawing.Drawing2D.Matrix)
            MyBase.New(t)
        End Sub

        Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
            ' Works on a clone so the shared Matrix is left unchanged; the clone is disposed after
            ' use.
            Dim centeredTransform As System.Drawing.Drawing2D.Matrix = Matrix.Clone()
            Dim c As System.Drawing.Point = sel.Center
            centeredTransform.Translate(-c.X, -c.Y, System.Drawing.Drawing2D.MatrixOrder.Prepend)
            centeredTransform.Translate(c.X, c.Y, System.Drawing.Drawing2D.MatrixOrder.Append)
            transform(sel, centeredTransform, True)
            centeredTransform.Dispose()
        End Sub

    End Class

    '''<summary>transformer linéaire des centres</summary>
    Public Class PNMLLinearlyTransformCenters
        Inherits PNMLLinearlyTransform

        Public Sub New(ByVal t As System.Drawing.Drawing2D.Matrix)
            MyBase.New(t)
        End Sub

        Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
            If Not applies(sel) Then Return ' could get spoiled by bendings earlier in the net
            transform(sel, Matrix, False)
        End Sub

    End Class
End Namespace
