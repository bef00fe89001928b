Imports System.Drawing
Imports PNML

Namespace PNMLModifiers
    Public Class PNMLSnapArcsToGrid : Inherits PNMLGridBasedModifier

        ''' <summary>
        ''' Constructor creating a modifier to which the grid implementation too
        ''' is to be provided. 
        ''' </summary>
        ''' <param name="g">A delegate function yielding the grid to which to adjust. 
        ''' Typically, this is a pointer to a Grid held by the view to which the selection belnogs;
        ''' </param>
        ''' <remarks></remarks>
        Sub New(ByVal g As GridProvider)
            MyBase.New(g)
        End Sub

        ''' <summary>
        ''' This tests if the modifier applies.
        ''' </summary>
        ''' <param name="sel">The selection in question.</param>
        ''' <returns> True iff there is at least one arc in the selection which after being applied to 
        ''' would have center point not on the nearest grid point.</returns>
        ''' <remarks></remarks>
        Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean

            ' Dry run: this only reports whether some support point is off the grid. Nothing is
            ' moved.
            Return _snapArcsToGrid(sel, False)

        End Function

        ''' <summary>
        ''' Applies the modifiert o the elements in the selection if it applies.
        ''' </summary>
        ''' <param name="sel"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)
            _snapArcsToGrid(sel, True)
        End Sub

        ''' <summary>
        ''' Snapping all support points of the arcs to the nearest grid point.
        ''' </summary>
        ''' <param name="sel">The selection that grid is applied to.</param>
        ''' <param name="reallyDoIt">If the arcs might be snapped (reallyDoIt==True) </param>
        ''' <returns>True Iff the arcs were actually snapped</returns>
        ''' <remarks></remarks>
        Private Function _snapArcsToGrid(ByVal sel As PNML.IPNMLSelectionRO, _
                                         ByVal reallyDoIt As Boolean) _
                                                               As Boolean
            Dim applied As Boolean = False

            For Each a As PNML.PNMLArc In sel.ArcsWithVirtual
                Dim i As Integer
                For i = 1 To a.SupportPoints.Count
                    Dim p As Point = a.SupportPoints(i)
                    Dim sp As Point = Grid.Snapped(p)
                    ' Points already on the grid are left alone, so a fully snapped selection
                    ' yields False and the modifier does not apply.
                    If sp.Equals(p) Then Continue For
                    ' In a dry run the first off-grid point is enough to answer, so the scan stops
                    ' here.
                    If Not reallyDoIt Then Return True
                    applied = True
                    ' The snapped point replaces the original in place, so later checks see it as
                    ' on the grid.
                    a.SupportPoints(i) = sp
                Next
            Next

            ' True only when at least one support point was actually moved.
            Return applied
        End Function
    End Class
End Namespace
