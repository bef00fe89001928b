' Pushes the net's other elements away from a selection along one axis so they stop reaching into
' the selection's margined bounding box. applies runs the same routine as a dry run and apply runs
' it for real, so both reach the same answer from the same input. The other elements are split
' into two groups at the selection's center. Each group is offset rigidly, which keeps its inner
' layout.
Imports System.Drawing
Imports PNML

Namespace PNMLModifiers
    Public Class PNML1DStretcher
        Inherits PNMLHVAdjustment

        Public Sub New(ByVal vertically As Boolean, ByVal compact As Boolean)
            MyBase.New(vertically)
            m_compact = compact
        End Sub
        ''' <summary>
        ''' When set, only elements passing LeftOf/RightOf (or Above/Below) filters built from the
        ''' margined box's edges are pushed; otherwise every other element of the net is.
        ''' </summary>
        Protected m_compact As Boolean

        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            Return shiftAside(sel, False)
        End Function

        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            shiftAside(sel, True)
        End Sub

        Private Function shiftAside(ByVal sel As IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
            ' Without a position there is no box to clear, so nothing moves and applies reports
            ' false.
            If Not sel.HasPosition Then Return False
            Dim withMargin As Rectangle = sel.BoundingBoxMargined
            If vertically Then
                Dim others As IPNMLSelectionRO
                If m_compact Then
                    others = sel.Net.ContentAsSelection.LeftOf(withMargin.Right).RightOf(withMargin.Left).Except(sel)
                Else
                    others = sel.Net.ContentAsSelection.Except(sel)
                End If
                Dim result As Boolean = False
                Dim above As IPNMLSelection = others.Above(sel.Center.Y)
                If above.HasPosition Then
                    ' This is negative only when the upper group's bottom reaches past the
                    ' margined top. A top of 100 and a bottom of 120 give dy -20, which lifts the
                    ' group by 20; a bottom of 90 gives 0 and the group stays.
                    Dim dy As Integer = Math.Min(0, withMargin.Top - above.BoundingBox.Bottom)
                    If dy <> 0 Then
                        result = True
                        If reallyDoIt Then above.Offset(New Point(0, dy))
                    End If
                End If
                ' Everything not counted as above the center forms the lower group, which is
                ' pushed down by its overlap in the same way.
                Dim below As IPNMLSelection = others.Except(above)
                If below.HasPosition Then
                    Dim dy As Integer = Math.Max(0, withMargin.Bottom - below.BoundingBox.Top)
                    If dy <> 0 Then
                        result = True
                        If reallyDoIt Then below.Offset(New Point(0, dy))
                    End If
                End If
                Return result
            Else
                Dim sideways As IPNMLSelectionRO
                If m_compact Then
                    sideways = sel.Net.ContentAsSelection.Above(withMargin.Bottom).Below(withMargin.Top).Except(sel)
                Else
                    sideways = sel.Net.ContentAsSelection.Except(sel)
                End If
                Dim result As Boolean = False
                ' The horizontal case mirrors the vertical one: the left group moves left by its
                ' overlap past the margined left edge, and the rest moves right.
                Dim leftOf As IPNMLSelection = sideways.LeftOf(sel.Center.X)
                If leftOf.HasPosition Then
                    Dim dx As Integer = Math.Min(0, withMargin.Left - leftOf.BoundingBox.Right)
                    If dx <> 0 Then
                        result = True
                        If reallyDoIt Then leftOf.Offset(New Point(dx, 0))
                    End If
                End If
                Dim rightOf As IPNMLSelection = sideways.Except(leftOf)
                If rightOf.HasPosition Then
                    Dim dx As Integer = Math.Max(0, withMargin.Right - rightOf.BoundingBox.Left)
                    If dx <> 0 Then
                        result = True
                        If reallyDoIt Then rightOf.Offset(New Point(dx, 0))
                    End If
                End If
                Return result
            End If
        End Function

    End Class
End Namespace
