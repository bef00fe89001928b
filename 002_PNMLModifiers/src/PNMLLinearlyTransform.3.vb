' Applies a System.Drawing affine matrix to the positions in a selection. Shared properties offer
' ready-made flips and quarter-turn rotations, ScaleBy builds a scaling matrix, and apply feeds
' the Matrix property into transform. transform gathers the selection's points into one array in
' enumeration order and transforms them in a single call. It then walks the selection again in the
' same order to write the points back.
Imports System.Drawing
Imports PNML
Imports PNML.Collections
Namespace PNMLModifiers
    Partial Public Class PNMLLinearlyTransform
        Inherits PNMLModifier
        Shared ReadOnly Property HorizontalFlip() As System.Drawing.Drawing2D.Matrix
            Get
                ' The rectangle constructor maps the unit square's upper-left, upper-right and
                ' lower-left corners to the three given points, so this matrix sends x to 1 - x
                ' and keeps y. It is a Static local, so all callers share one instance.
                Static _horizontalFlip As New System.Drawing.Drawing2D.Matrix(New Rectangle(0, 0, 1, 1), _
                 New Point() {New Point(1, 0), New Point(0, 0), New Point(1, 1)})
                Return _horizontalFlip
            End Get
        End Property
        Shared ReadOnly Property VerticalFlip() As System.Drawing.Drawing2D.Matrix
            Get
                ' The corners are mapped so that y goes to 1 - y and x is kept.
                Static _verticalFlip As _
                New System.Drawing.Drawing2D.Matrix(New Rectangle(0, 0, 1, 1), _
                  New Point() {New Point(0, 1), New Point(1, 1), New Point(0, 0)})
                Return _verticalFlip
            End Get
        End Property
        Shared ReadOnly Property LeftRotate() As System.Drawing.Drawing2D.Matrix
            Get
                Static _leftRotate As New System.Drawing.Drawing2D.Matrix
                ' Rotated by 270 degrees about the origin on the first read, while it is still the
                ' identity; later reads return the same shared matrix.
                If _leftRotate.IsIdentity Then _leftRotate.Rotate(270)
                Return _leftRotate
            End Get
        End Property
        Shared ReadOnly Property RightRotate() As System.Drawing.Drawing2D.Matrix
            Get
                Static _rightRotate As New System.Drawing.Drawing2D.Matrix
                If _rightRotate.IsIdentity Then _rightRotate.Rotate(90)
                Return _rightRotate
            End Get
        End Property


        ''' <summary>
        ''' Returns a new matrix on each call, scaling x by scale.X and y by scale.Y.
        ''' </summary>
        Public Shared Function ScaleBy(ByVal scale As PointF) As System.Drawing.Drawing2D.Matrix
            Dim m As New System.Drawing.Drawing2D.Matrix
            m.Scale(scale.X, scale.Y)
            Return m
        End Function

        ''' <summary>
        ''' Overridable: apply transforms with this property, while applies tests the matrix passed
        ''' to the constructor.
        ''' </summary>
        Protected Overridable ReadOnly Property Matrix() As System.Drawing.Drawing2D.Matrix
            Get
                Return _transformationMatrix
            End Get
        End Property
        Public Sub New(ByVal t As System.Drawing.Drawing2D.Matrix)
            _transformationMatrix = t
        End Sub
        ''' <summary>
        ''' There is nothing to do for a selection without a position or for an identity matrix.
        ''' </summary>
        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
            If Not sel.HasPosition OrElse _transformationMatrix.IsIdentity Then
                Return False
            Else
                Return True
            End If
        End Function
        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            If Not applies(sel) Then Return
            transform(sel, Matrix, True)
        End Sub
        ''' <summary>
        ''' With useCorners, two opposite corners of each node are transformed, so its size follows
        ''' the matrix; otherwise only its centre moves. Arc support points are transformed in both
        ''' cases.
        ''' </summary>
        Protected Shared Sub transform(ByVal sel As IPNMLSelectionRO, ByVal t As System.Drawing.Drawing2D.Matrix, ByVal useCorners As Boolean)
            Dim ps As New PNML.Collections.Points
            For Each ne As PNMLNetElement In sel
                If TypeOf ne Is PNMLNode Then
                    Dim no As PNMLNode = CType(ne, PNMLNode)
                    If useCorners Then
                        ps.Add(New Point(no.Left, no.Top))
                        ps.Add(New Point(no.Right, no.Bottom))
                    Else
                        ps.Add(no.Center)
                    End If
                ElseIf TypeOf ne Is PNMLArc Then
                    Dim ar As PNMLarc = CType(ne, PNMLArc)
                    ps.AddRange(ar.SupportPoints)
                End If
            Next
            ' VB gives the upper bound here, so the array has one more slot than there are points;
            ' ps is indexed from 1.
            Dim pts(ps.Count) As Point
            For i As Integer = 0 To ps.Count - 1
                pts(i) = ps.Item(i + 1)
            Next
            t.TransformPoints(pts)
            Dim k As Integer = 0
            ' This second pass must visit elements in the same order as the first and use the same
            ' number of points for each, or k would pick up another element's points.
            For Each ne As PNMLNetElement In sel
                If TypeOf ne Is PNMLNode Then
                    Dim no As PNMLNode = CType(ne, PNMLNode)
                    If useCorners Then
                        ' The corners are re-ordered because a flip or rotation can swap them:
                        ' flipping a node with Left 2 and Right 5 horizontally gives x values -1
                        ' and -4, which are rebuilt as a box from -4 to -1 with width 3.
                        Dim corner1 As New Point(Math.Min(pts(k).X, pts(k + 1).X), Math.Min(pts(k).Y, pts(k + 1).Y))
                        Dim corner2 As New Point(Math.Max(pts(k).X, pts(k + 1).X), Math.Max(pts(k).Y, pts(k + 1).Y))
                        Dim r As New Rectangle(corner1, New Size(corner2.X - corner1.X, corner2.Y - corner1.Y))
                        Dim b As New Drawing.RectangleByC(r)
                        no.Center = b.Center
                        ' The size is set to twice b.Radius in each direction.
                        no.Dimension = New Size(b.Radius.Width * 2, b.Radius.Height * 2)
                        k += 2
                    Else
                        no.Center = pts(k)
                        k += 1
                    End If
                ElseIf TypeOf ne Is PNMLArc Then
                    Dim ar As PNMLarc = CType(ne, PNMLArc)
                    For i As Integer = 1 To ar.SupportPoints.Count
                        ar.SupportPoints(i) = pts(k)
                        k += 1
                    Next
                End If
            Next
        End Sub
    End Class
End Namespace
