' Applies a GDI+ affine matrix to the positions of a selection's nodes and arcs. transform gathers
' points from each element in enumeration order and transforms them in one call. It then walks the
' selection again in the same order to write them back, so both passes must see the same element
' order. Nodes contribute two opposite corners or their center, and arcs contribute their support
' points.
Imports PNML
Imports PNMLProperties
Imports System.Drawing
Imports PNML.Collections
Imports Drawing

Namespace PNMLModifiers
    Public Class PNMLLinearlyTransform
        Inherits PNMLModifier

#Region " Some Common Transformations "
        Public Shared ReadOnly Property HorizontalFlip() As Drawing2D.Matrix
            Get
                ' Maps the unit square's corners (0,0), (1,0), (0,1) to (1,0), (0,0), (1,1), which
                ' gives x' = 1 - x with y unchanged. The Static instance is built once, and the
                ' same object is returned on each call.
                Static result As New Drawing2D.Matrix(New Rectangle(0, 0, 1, 1), New Point() {New Point(1, 0), New Point(0, 0), New Point(1, 1)})
                Return result
            End Get
        End Property

        Public Shared ReadOnly Property VerticalFlip() As Drawing2D.Matrix
            Get
                ' Same scheme, giving y' = 1 - y with x unchanged.
                Static result As New Drawing2D.Matrix(New Rectangle(0, 0, 1, 1), New Point() {New Point(0, 1), New Point(1, 1), New Point(0, 0)})
                Return result
            End Get
        End Property

        Public Shared ReadOnly Property LeftRotate() As Drawing2D.Matrix
            Get
                Static result As New Drawing2D.Matrix
                ' The identity check rotates the shared matrix only on first access, so later
                ' reads do not keep turning it.
                If result.IsIdentity() Then
                    result.Rotate(270)
                End If
                Return result
            End Get
        End Property

        Public Shared ReadOnly Property RightRotate() As Drawing2D.Matrix
            Get
                Static result As New Drawing2D.Matrix
                If result.IsIdentity() Then
                    result.Rotate(90)
                End If
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Unlike the properties above, this builds a new matrix on each call.
        ''' </summary>
        Public Shared Function ScaleBy(ByVal scale As PointF) As Drawing2D.Matrix
            Dim result As New Drawing2D.Matrix
            result.Scale(scale.X, scale.Y)
            Return result
        End Function
#End Region

        Protected Overridable ReadOnly Property Matrix() As Drawing2D.Matrix
            Get
                Return _transformationMatrix
            End Get
        End Property
        Private ReadOnly _transformationMatrix As Drawing2D.Matrix

        Public Sub New(ByVal t As Drawing2D.Matrix)
            _transformationMatrix = t
        End Sub

        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            ' An identity matrix, or a selection without position, leaves nothing to change.
            If Not sel.HasPosition OrElse _transformationMatrix.IsIdentity Then Return False
            Return True
        End Function

        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            If Not applies(sel) Then Return
            transform(sel, Matrix, True)
        End Sub

        Protected Shared Sub transform(ByVal sel As IPNMLSelectionRO, ByVal t As Drawing2D.Matrix, ByVal useCorners As Boolean)
            Dim refPoints As Points = New Points
            For Each el As PNMLNetElement In sel
                If TypeOf el Is PNMLNode Then
                    Dim n As PNMLNode = CType(el, PNMLNode)
                    If useCorners Then
                        refPoints.Add(New Point(n.Left, n.Top))
                        refPoints.Add(New Point(n.Right, n.Bottom))
                    Else
                        refPoints.Add(n.Center)
                    End If
                ElseIf TypeOf el Is PNMLArc Then
                    Dim a As PNMLArc = CType(el, PNMLArc)
                    refPoints.AddRange(a.SupportPoints)
                End If
            Next
            ' Points is read with indices 1 to Count, so entry i+1 fills array slot i.
            Dim points(refPoints.Count) As Point
            For i As Integer = 0 To refPoints.Count - 1
                points(i) = refPoints(i + 1)
            Next
            t.TransformPoints(points)
            Dim p As Integer = 0
            For Each el As PNMLNetElement In sel
                If TypeOf el Is PNMLNode Then
                    Dim n As PNMLNode = CType(el, PNMLNode)
                    If useCorners Then
                        ' Transforming can swap the corners, so min and max rebuild a proper
                        ' rectangle. Under HorizontalFlip, corners (2,0) and (4,6) become (-1,0)
                        ' and (-3,6), giving top-left (-3,0) and bottom-right (-1,6).
                        Dim topLeft As Point = New Point(Math.Min(points(p).X, points(p + 1).X), Math.Min(points(p).Y, points(p + 1).Y))
                        Dim bottomRight As Point = New Point(Math.Max(points(p).X, points(p + 1).X), Math.Max(points(p).Y, points(p + 1).Y))
                        Dim flipped As RectangleByC = New RectangleByC(New Rectangle(topLeft, New Size(bottomRight.X - topLeft.X, bottomRight.Y - topLeft.Y)))
                        n.Center = flipped.Center
                        n.Dimension = New Size(flipped.Radius.Width * 2, flipped.Radius.Height * 2)
                        p += 2
                    Else
                        n.Center = points(p)
                        p += 1
                    End If
                ElseIf TypeOf el Is PNMLArc Then
                    Dim a As PNMLArc = CType(el, PNMLArc)
                    For intIndex As Integer = 1 To a.SupportPoints.Count
                        a.SupportPoints(intIndex) = points(p)
                        p += 1
                    Next
                End If
            Next
        End Sub

    End Class

    Public Class PNMLLinearlyTransformCentered
        Inherits PNMLLinearlyTransform

        Public Sub New(ByVal t As Drawing2D.Matrix)
            MyBase.New(t)
        End Sub

        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            ' The clone keeps the translations out of the shared matrix. Prepending minus the
            ' center and appending plus it makes the center the pivot: RightRotate with center
            ' (10,10) sends (12,10) via (2,0) and (0,2) to (10,12).
            Dim m As Drawing2D.Matrix = Matrix.Clone
            Dim c As Point = sel.Center
            m.Translate(-c.X, -c.Y, Drawing2D.MatrixOrder.Prepend)
            m.Translate(c.X, c.Y, Drawing2D.MatrixOrder.Append)
            transform(sel, m, True)
            ' Only the clone is disposed; the constructor's matrix stays untouched.
            m.Dispose()
        End Sub

    End Class
End Namespace
