' Tests the wrapped property on a new selection over the same net that holds only the element
' supplied by the primary selector. Everything else in the incoming selection is ignored.
Imports PNML
Imports PNMLProperties
Namespace PNMLModifiers
	Public Class PNMLOnPrimarySelector
		Inherits PNMLProperty
		Dim _primarySelector As PNMLNetElementProvider
		Dim _property As IPNMLProperty
		Public Sub New(ByVal prop As IPNMLProperty, ByVal primarySelector As PNMLNetElementProvider)
			_property = prop
			_primarySelector = primarySelector
		End Sub
		Protected ReadOnly Property Primary() As PNMLNetElement
			Get
				' Without a selector, Primary is Nothing, and that value is still passed to Add.
				If _primarySelector Is Nothing Then Return Nothing
				Return _primarySelector()
			End Get
		End Property
		Public Overrides Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean
			Dim pushed As IPNMLSelection = New PNMLSelection(sel.Net)
			pushed.Add(Me.Primary)
			Return _property.Applies(pushed)
		End Function
	End Class
End Namespace
