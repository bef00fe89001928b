' Thins an arc's support points. Applies runs the same pass without writing and answers True as
' soon as it finds a point to drop; apply rebuilds the list in place.
Imports PNML
Imports PNML.Collections
Imports System.Drawing
Imports System.Math
Imports Drawing.MathByC

Namespace PNMLModifiers
  Public Class PNMLNormalizeSupportPoints
    Inherits PNMLElementModifier
    Public Sub New(ByVal minDistance As Single)
      MyBase.New()

      _minDistance = minDistance
    End Sub

    Public Overrides Function applies(ByVal elem As PNMLNetElement) As Boolean
      If elem Is Nothing Then Return False
      If Not TypeOf (elem) Is PNMLArc Then Return False
      Dim certainLine As Boolean
      With CType(elem, PNMLArc)
        certainLine = normalizeSupportPoints(.SupportPoints, False)
      End With
      Return certainLine
    End Function

    Public Overrides Sub apply(ByVal elem As PNMLNetElement)
      If elem Is Nothing Then Exit Sub
      If Not TypeOf (elem) Is PNMLArc Then Exit Sub
      With CType(elem, PNMLArc)
        normalizeSupportPoints(.SupportPoints, True)
      End With
    End Sub

    ''' <summary>
    ''' A point is dropped when it lies within _minDistance of the following point, or, from the
    ''' third onward, within _minDistance of the segment between its neighbours; e.g. with 5,
    ''' (0,0),(10,1),(20,0) loses (10,1), which is 1 from the line.
    ''' </summary>
    Private Function normalizeSupportPoints(ByVal supPoints As Points, ByVal reallyDoIt As Boolean) As Boolean
      ' Fewer than two points leaves nothing to compare.
      If supPoints.Count < 2 Then Return False

      Dim newSupportPoints As Points = New Points
      Dim madeChanges As Boolean

      Dim supPtNr As Integer = 0

      Dim prevPt As Point
      Dim actPt As Point
      Dim nextPt As Point
      For Each nextPt In supPoints
        ' The first pass only loads actPt; each later pass judges actPt using nextPt and the
        ' previous point.
        If supPtNr <> 0 Then
          If LengthF(MinF(ToF(nextPt), ToF(actPt))) < _minDistance Then
            ' In check mode the first removable point is enough to answer True.
            If Not reallyDoIt Then Return True
            'then do not copy from supportPoints to newSupportPoints
          ElseIf supPtNr = 1 Then
            ' just copy from supportPoints to newSupportPoints
            newSupportPoints.Add(actPt)
          ElseIf DistanceToLineSegment(ToF(actPt), ToF(prevPt), ToF(nextPt)) < _minDistance Then
            If Not reallyDoIt Then Return True
            'then do not copy from supportPoints to newSupportPoints
          Else
            ' just copy from supportPoints to newSupportPoints
            newSupportPoints.Add(actPt)

          End If
        End If
        supPtNr += 1
        ' prevPt is the previous point of the original list, not the previous kept one.
        prevPt = actPt
        actPt = nextPt
      Next
      ' do not forget the last
      newSupportPoints.Add(supPoints(supPoints.Count))
      ' A changed count is the only sign that points were dropped.
      madeChanges = Not (newSupportPoints.Count = supPoints.Count)
      If reallyDoIt Then
        ' Clears and refills the arc's own list, so the arc sees the change without a setter.
        supPoints.Clear()
        supPoints.AddRange(newSupportPoints)
      End If
      Return madeChanges
    End Function


    Private _minDistance As Single
  End Class
End Namespace
