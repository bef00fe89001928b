' Applies an affine matrix to the positions of a selection's nodes and arc support points. All
' points are collected into one array, transformed in a single call, then written back by walking
' the selection again in the same order. Shared properties build common matrices: ScaleBy makes a
' new one on each call, while the flips and rotations are cached and each call returns the same
' instance. Subclasses may supply another matrix through the overridable matrix property.
Imports System.Drawing
Imports _Drawing = Drawing


Namespace PNMLModifiers
Public Class PNMLLinearlyTransform
    Inherits PNMLModifier

    Public Shared ReadOnly Property ScaleBy(ByVal scale As PointF) As System.Drawing.Drawing2D.Matrix
        Get
            Dim m As New Drawing2D.Matrix
            m.Scale(scale.X, scale.Y)
            Return m
        End Get
    End Property

    Public Shared ReadOnly Property HorizontalFlip() As System.Drawing.Drawing2D.Matrix
        Get
            ' The three points give the images of the unit square's upper-left, upper-right and
            ' lower-left corners, so x maps to 1 − x and y is kept.
            Static _HorizontalFlip As New Drawing2D.Matrix(New Rectangle(0, 0, 1, 1), New Point() {New Point(1, 0), New Point(0, 0), New Point(1, 1)})
            Return _HorizontalFlip
        End Get
    End Property

    Public Shared ReadOnly Property VerticalFlip() As System.Drawing.Drawing2D.Matrix
        Get
            ' Here y maps to 1 − y and x is kept.
            Static _VerticalFlip As New Drawing2D.Matrix(New Rectangle(0, 0, 1, 1), New Point() {New Point(0, 1), New Point(1, 1), New Point(0, 0)})
            Return _VerticalFlip
        End Get
    End Property

    Public Shared ReadOnly Property LeftRotate() As System.Drawing.Drawing2D.Matrix
        Get
            Static _LeftRotate As New Drawing2D.Matrix
            ' The cached matrix starts as identity, so the rotation is added only on first access
            ' rather than accumulating on every read.
            If _LeftRotate.IsIdentity Then
                _LeftRotate.Rotate(270)
            End If
            Return _LeftRotate
        End Get
    End Property

    Public Shared ReadOnly Property RightRotate() As System.Drawing.Drawing2D.Matrix
        Get
            Static _RightRotate As New Drawing2D.Matrix
            If _RightRotate.IsIdentity Then
                _RightRotate.Rotate(90)
            End If
            Return _RightRotate
        End Get
    End Property

    Private ReadOnly _transformationMatrix As Drawing2D.Matrix

    Protected Overridable ReadOnly Property matrix() As Drawing2D.Matrix
        Get
            Return _transformationMatrix
        End Get
    End Property

    Public Sub New(ByVal t As Drawing2D.Matrix)
        _transformationMatrix = t
    End Sub

    Default Protected Overrides ReadOnly Property applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
        Get
            If Not sel.HasPosition OrElse _transformationMatrix.IsIdentity Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
        If Not applies(sel) Then
        Else
            transform(sel, matrix)
        End If
    End Sub

    Protected Shared Sub transform(ByVal sel As PNML.IPNMLSelectionRO, ByVal t As Drawing2D.Matrix)
        Dim transformables As New PNML.Collections.Points
        For Each ne As PNML.PNMLNetElement In sel
            If TypeOf ne Is PNML.PNMLNode Then
                Dim n As PNML.PNMLNode = ne
                transformables.Add(New Point(n.Left, n.Top))
                transformables.Add(New Point(n.Right, n.Bottom))
            ElseIf TypeOf ne Is PNML.PNMLArc Then
                Dim a As PNML.PNMLArc = ne
                transformables.AddRange(a.SupportPoints)
            End If
        Next

        ' The VB bound is the upper index, giving Count + 1 slots; items of transformables are
        ' read starting from index 1.
        Dim points = New Point(transformables.Count) {}

        For i = 0 To transformables.Count - 1
            points(i) = transformables(i + 1)
        Next
        t.TransformPoints(points)

        ' Walks the selection in the same order with the same type tests, so ipoint stays aligned:
        ' two points per node, one per arc support point.
        Dim ipoint As Integer = 0
        For Each ne As PNML.PNMLNetElement In sel
            If TypeOf ne Is PNML.PNMLNode Then
                Dim n As PNML.PNMLNode = ne
                ' Corners may swap under a flip or rotation; min and max rebuild an upright box,
                ' e.g. a horizontal flip sends (0,0) and (10,4) to (1,0) and (-9,4), giving
                ' top-left (-9,0) and size 10 by 4.
                Dim iTL As New Point(Math.Min(points(ipoint).X, points(ipoint + 1).X), Math.Min(points(ipoint).Y, points(ipoint + 1).Y))
                Dim iBR As New Point(Math.Max(points(ipoint).X, points(ipoint + 1).X), Math.Max(points(ipoint).Y, points(ipoint + 1).Y))
                Dim mbr As New _Drawing.RectangleByC(New Rectangle(iTL, New Size(iBR.X - iTL.X, iBR.Y - iTL.Y)))
                n.Center = mbr.Center
                n.Dimension = New Size(mbr.Radius.Width * 2, mbr.Radius.Height * 2)
                ipoint += 2
            ElseIf TypeOf ne Is PNML.PNMLArc Then
                Dim a As PNML.PNMLArc = ne
                For j = 1 To a.SupportPoints.Count
                    a.SupportPoints(j) = points(ipoint)
                    ipoint += 1
                Next
            End If
        Next
    End Sub
End Class
End Namespace
