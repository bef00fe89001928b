Namespace Drawing.HitTesting
  ''' <summary>
  ''' Where a point lies on a rectangle; a node snaps by this mark.
  ''' </summary>
  Public Enum RectangleHit
    Outside
    CenterTick
    LeftTop
  End Enum
End Namespace

Namespace Drawing
  ''' <summary>
  ''' A grid of cells of Size, shifted by an offset; a point within SnapDistance of a grid point
  ''' snaps to it. An empty Size or SnapDistance means no grid.
  ''' </summary>
  Public Class Grid
    Private ReadOnly _offset As Size
    Private ReadOnly _size As Size
    Private ReadOnly _snapDistance As Size

    Public Sub New(ByVal offset As Size, ByVal size As Size, ByVal snapDistance As Size)
      _offset = offset
      _size = size
      _snapDistance = snapDistance
    End Sub

    Public ReadOnly Property Size As Size
      Get
        Return _size
      End Get
    End Property

    Public ReadOnly Property SnapDistance As Size
      Get
        Return _snapDistance
      End Get
    End Property

    Private Shared Function snapped(ByVal v As Integer, ByVal offset As Integer, ByVal cell As Integer, ByVal distance As Integer) As Integer
      If cell <= 0 Then Return v
      Dim g As Integer = offset + CInt(Math.Round((v - offset) / cell, MidpointRounding.AwayFromZero)) * cell
      If Math.Abs(g - v) > distance Then Return v
      Return g
    End Function

    Public Function Snapped(ByVal p As Point) As Point
      Return New Point(snapped(p.X, _offset.Width, _size.Width, _snapDistance.Width),
                       snapped(p.Y, _offset.Height, _size.Height, _snapDistance.Height))
    End Function

    ''' <summary>
    ''' r moved so that its mark where lies on the grid; Outside leaves it as it is.
    ''' </summary>
    Public Function Snapped(ByVal r As Rectangle, ByVal where As HitTesting.RectangleHit) As Rectangle
      Dim mark As Point
      Select Case where
        Case HitTesting.RectangleHit.CenterTick
          mark = New RectangleByC(r).Center
        Case HitTesting.RectangleHit.LeftTop
          mark = r.Location
        Case Else
          Return r
      End Select
      Dim s As Point = Snapped(mark)
      r.Offset(s.X - mark.X, s.Y - mark.Y)
      Return r
    End Function
  End Class

  ''' <summary>
  ''' A rectangle seen from its centre.
  ''' </summary>
  Public Class RectangleByC
    Private ReadOnly _r As Rectangle

    Public Sub New(ByVal r As Rectangle)
      _r = r
    End Sub

    Public ReadOnly Property Center As Point
      Get
        Return New Point(_r.X + _r.Width \ 2, _r.Y + _r.Height \ 2)
      End Get
    End Property

    Public ReadOnly Property Radius As Size
      Get
        Return New Size(_r.Width \ 2, _r.Height \ 2)
      End Get
    End Property
  End Class

  Public Module MathByC
    Public Function ToF(ByVal p As Point) As PointF
      Return New PointF(p.X, p.Y)
    End Function

    ''' <summary>a - b</summary>
    Public Function MinF(ByVal a As PointF, ByVal b As PointF) As PointF
      Return New PointF(a.X - b.X, a.Y - b.Y)
    End Function

    Public Function LengthF(ByVal v As PointF) As Single
      Return CSng(Math.Sqrt(v.X * v.X + v.Y * v.Y))
    End Function

    Public Function DistanceToLineSegment(ByVal p As PointF, ByVal a As PointF, ByVal b As PointF) As Single
      Dim ab As PointF = MinF(b, a)
      Dim lengthSquared As Single = ab.X * ab.X + ab.Y * ab.Y
      If lengthSquared = 0 Then Return LengthF(MinF(p, a))
      Dim t As Single = Math.Max(0, Math.Min(1, ((p.X - a.X) * ab.X + (p.Y - a.Y) * ab.Y) / lengthSquared))
      Return LengthF(MinF(p, New PointF(a.X + t * ab.X, a.Y + t * ab.Y)))
    End Function
  End Module
End Namespace
