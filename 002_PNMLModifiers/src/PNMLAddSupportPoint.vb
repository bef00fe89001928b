' Inserts a support point into an arc. The point comes from a provider delegate, and a segment
' selector chooses the segment of the arc after which it goes.
Imports PNML
Imports PNMLUtilities
Imports System.Drawing
Namespace PNMLModifiers
	Public Class PNMLAddSupportPoint
		Inherits PNMLElementModifier
		'Adds a support point to a selected arc in given selection.
		Private _pointer As PointProvider
		Private _segmentSelector As SegmentProvider
		Public Sub New(ByVal pointer As PointProvider, ByVal segmentSelector As SegmentProvider)
			_pointer = pointer
			_segmentSelector = segmentSelector
		End Sub

		Public Overrides Function applies(ByVal elem As PNML.PNMLNetElement) As Boolean
			If Not TypeOf elem Is PNMLArc Then Return False
			Return True
		End Function
		Public Overrides Sub apply(ByVal elem As PNML.PNMLNetElement)
			If Not applies(elem) Then Return
			Dim arc As PNMLArc = DirectCast(elem, PNMLArc)
			Dim pt As Point = _pointer()
			Dim segment As Integer = _segmentSelector(arc, pt)
			' A segment of -1 means none was chosen and nothing is inserted. Otherwise the point
			' goes at index segment + 1, so segment 2 places it at index 3.
			If segment > -1 Then arc.SupportPoints.Insert(segment + 1, pt)
		End Sub
	End Class
End Namespace
