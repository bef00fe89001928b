' Exposes a modifier as a property that holds for a selection exactly when the modifier applies to
' it.
Imports PNML
Imports PNMLProperties
Namespace PNMLModifiers
	Public Class PNMLApplies
		Inherits PNMLProperty

		Private _modifier As IPNMLModifier

		Public Sub New(ByVal m As IPNMLModifier)
			_modifier = m
		End Sub
		Public Overrides Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean
			Return _modifier.Applies(sel)
		End Function
	End Class
End Namespace
