' Sets a transition–place arc's full type to a fixed type given at construction. Because apply
' checks applies first, it acts only on such arcs whose type differs and can be set.
Imports PNML
Namespace PNMLModifiers
	Public Class PNMLChangeChannelArcType
		Inherits PNMLElementModifier
		''' <summary>
		''' The only constructor overwrites this initial value.
		''' </summary>
		Private _arcType As String = "biflow"
		Public Sub New(ByVal arcType As String)
			_arcType = arcType
		End Sub
		'Action predicates applicable
		Public Overrides Function applies(ByVal elem As PNML.PNMLNetElement) As Boolean
			If Not TypeOf elem Is PNMLTransPlaceArc Then Return False
			Dim arc As PNMLTransPlaceArc = DirectCast(elem, PNMLTransPlaceArc)
			' An arc that already has the wanted type counts as not applicable, so apply leaves it
			' alone.
			If (_arcType = arc.FullType) Then Return False
			Return arc.CanSetFullType(_arcType)
		End Function

		'Action
		Public Overrides Sub apply(ByVal elem As PNML.PNMLNetElement)
			If Not applies(elem) Then Return
			Dim arc As PNMLTransPlaceArc = DirectCast(elem, PNMLTransPlaceArc)
			arc.SetFullType(_arcType)
		End Sub
	End Class
End Namespace
