Imports System.Drawing
Namespace PNMLModifiers
'
' Applicable if some node in stretchable.contents either crosses stretchable's
' diameter (if alignment), or IS stretchable (if compact)
' 
' Its effect is to translate all (isolated) nodes that excessively stretch as follows:
' - Stretch to the left of the diameter of the leftmost node until it touches the leftmost node
' - Stretch to the right of the diameter of the rightmost node until it touches the rightmost node.
Public Class PNML1DStretcher
    Inherits PNMLHVAdjustment

    Private m_compact As Boolean
    Public Sub New(ByVal vertically As Boolean, ByVal compact As Boolean)
        MyBase.new(vertically)
        m_compact = compact
    End Sub

    Default Protected Overrides ReadOnly Property applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
        Get
            Return shiftAside(sel, False)
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
        shiftAside(sel, True)
    End Sub

    ''' <summary>
    ''' With reallyDoIt False it only reports whether either side overlaps the margined box, and
    ''' nothing moves.
    ''' </summary>
    Private Function shiftAside(ByVal sel As PNML.IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
        If Not sel.HasPosition Then
            Return False
        End If

        ' We must be careful not to push away ANY node: for example, if "vertically" and there is 200 pixels oh
        ' the right of sel's bounding box, but on the left side of shiftable's diameter, you can't push sel up/down.

        Dim shiftable As PNML.IPNMLSelectionRO
        Dim shiftAboveOrLeft As PNML.IPNMLSelection
        Dim shiftBelowOrRight As PNML.IPNMLSelection

        Dim diameter As Rectangle = sel.BoundingBoxMargined

        If MyBase.vertically Then
            If m_compact Then
                ' In compact mode the only candidates are items in the column spanned by the
                ' margined box.
                shiftable = sel.Net.ContentAsSelection.LeftOf(diameter.Right).RightOf(diameter.Left).Except(sel)
            Else
                shiftable = sel.Net.ContentAsSelection.Except(sel)
            End If

            ' Items above the selection's center move up as one group and everything else moves
            ' down, so each group keeps its internal layout.
            shiftAboveOrLeft = shiftable.Above(sel.Center.Y)
            shiftBelowOrRight = shiftable.Except(shiftAboveOrLeft)
        Else
            If m_compact Then
                shiftable = sel.Net.ContentAsSelection.Above(diameter.Bottom).Below(diameter.Top).Except(sel)
            Else
                shiftable = sel.Net.ContentAsSelection.Except(sel)
            End If

            shiftAboveOrLeft = shiftable.LeftOf(sel.Center.X)
            shiftBelowOrRight = shiftable.Except(shiftAboveOrLeft)
        End If

        Dim d As Integer
        Dim bChanged As Boolean = False

        If MyBase.vertically Then
            ' This is negative only when the upper group reaches into the margined box. Top 100
            ' and group Bottom 120 give d = -20, a 20-pixel shift up.
            d = Math.Min(0, diameter.Top - shiftAboveOrLeft.BoundingBox.Bottom)
            ' A nonzero Integer converts to True. An empty group has no box and stays.
            If d AndAlso shiftAboveOrLeft.HasPosition Then
                bChanged = True
                If reallyDoIt Then
                    shiftAboveOrLeft.Offset(New Point(0, d))
                End If
            End If
            ' This is positive only on overlap. Bottom 200 and group Top 180 push the lower group
            ' 20 pixels down.
            d = Math.Max(0, diameter.Bottom - shiftBelowOrRight.BoundingBox.Top)
            If d AndAlso shiftBelowOrRight.HasPosition Then
                bChanged = True
                If reallyDoIt Then
                    shiftBelowOrRight.Offset(New Point(0, d))
                End If
            End If
        Else
            d = Math.Min(0, diameter.Left - shiftAboveOrLeft.BoundingBox.Right)
            If d AndAlso shiftAboveOrLeft.HasPosition Then
                bChanged = True
                If reallyDoIt Then
                    shiftAboveOrLeft.Offset(New Point(d, 0))
                End If
            End If
            d = Math.Max(0, diameter.Right - shiftBelowOrRight.BoundingBox.Left)
            If d AndAlso shiftBelowOrRight.HasPosition Then
                bChanged = True
                If reallyDoIt Then
                    shiftBelowOrRight.Offset(New Point(d, 0))
                End If
            End If
        End If
        Return bChanged
    End Function
End Class
End Namespace
