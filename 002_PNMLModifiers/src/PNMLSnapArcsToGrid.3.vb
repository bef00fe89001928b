' Snaps arc support points, virtual arcs included, onto the grid. One routine serves both members:
' for applies it returns True at the first point that would move and changes nothing; for apply it
' replaces every off-grid point with its snapped position and reports whether any changed.
Imports System.Drawing
Imports _Drawing = Drawing
Namespace PNMLModifiers
Public Class PNMLSnapArcsToGrid
    Inherits PNMLModifier

    Private ReadOnly _grid As _Drawing.Grid

    Private ReadOnly Property grid() As _Drawing.Grid
        Get
            Return _grid
        End Get
    End Property

    Public Sub New(ByVal g As _Drawing.Grid)
        _grid = g
    End Sub

    Default Protected Overrides ReadOnly Property applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
        Get
            Return _snapArcsToGrid(sel, False)
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
        _snapArcsToGrid(sel, True)
    End Sub

    Private Function _snapArcsToGrid(ByVal sel As PNML.IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
        Dim b As Boolean = False
        For Each a As PNML.PNMLArc In sel.ArcsWithVirtual
            ' Support points are indexed from 1 to Count.
            For i = 1 To a.SupportPoints.Count
                Dim p As Point = a.SupportPoints(i)
                Dim pAfterSnap As Point = grid.Snapped(p)
                If pAfterSnap.Equals(p) Then
                Else
                    If Not reallyDoIt Then
                        Return True
                    Else
                        b = True
                        a.SupportPoints(i) = pAfterSnap
                    End If
                End If
            Next
        Next
        Return b
    End Function
End Class
End Namespace
