Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace PNMLModifiers
    ''' <summary>
    ''' Transforms all centers of the ControlPoints in a selected NetElement
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PNMLLinearlyTransformCenters
        Inherits PNMLLinearlyTransform

#Region " Constructor "
        ''' <summary>
        ''' Constructor of linear transforms
        ''' </summary>
        ''' <param name="t">A matrix inducing the linear transform to apply.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal t As Matrix)
            ' The matrix is handed to the base class, which holds it for the transform call in
            ' apply.
            MyBase.new(t)
        End Sub
#End Region

#Region " Overloaded methods "
        ''' <summary>
        ''' Applies the matrix to the selected net elements, if the modifier applies.
        ''' </summary>
        ''' <param name="sel">The context: the neighbouring net elements</param>
        ''' <remarks></remarks>
        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            ' apply checks applies itself, so a direct call on a selection the transform does not
            ' affect changes nothing.
            If applies(sel) = False Then Return

            transform(sel, Matrix, False)
        End Sub
#End Region

    End Class
End Namespace
