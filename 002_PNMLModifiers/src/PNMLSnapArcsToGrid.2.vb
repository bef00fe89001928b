' Snaps the support points of the selection's arcs, virtual arcs included, to the grid. applies
' and apply share one routine. With reallyDoIt False, it returns True at the first point that
' would move. With reallyDoIt True, it moves every such point and reports whether any moved.
Imports System.Drawing
Imports PNML
Imports PNML.Collections

Namespace PNMLModifiers
Public Class PNMLSnapArcsToGrid
    Inherits PNMLGridBasedModifier

#Region "Public Constructor"
    Public Sub New(ByVal g As GridProvider)
        MyBase.New(g)
    End Sub
#End Region

#Region "Overrides"
    Protected Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            Return _snapArcsToGrid(sel, False)
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
        _snapArcsToGrid(sel, True)
    End Sub
#End Region

#Region "Private"
    Private Function _snapArcsToGrid(ByVal sel As IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
        Dim answer As Boolean = False
        Dim i As Integer
        Dim pSnapped As Point
        Dim p As Point
        For Each a As PNML.PNMLArc In sel.ArcsWithVirtual
            ' Support points are indexed from 1 to Count here, and each snapped point is written
            ' back in place.
            For i = 1 To a.SupportPoints.Count()
                p = a.SupportPoints(i)
                pSnapped = Me.Grid.Snapped(p)
                If pSnapped.Equals(p) Then Continue For
                If Not reallyDoIt Then Return True
                answer = True
                a.SupportPoints(i) = pSnapped
            Next
        Next
        Return answer
    End Function
#End Region
End Class
End Namespace
