' Contract for selection modifiers: Apply changes a selection in place, while Execute returns a
' changed copy.
Imports PNML

Namespace PNMLModifiers
  Public Interface IPNMLModifier
    Inherits PNMLProperties.IPNMLProperty
    Sub Apply(ByVal sel As IPNMLSelection)
    Function Execute(ByVal sel As IPNMLSelectionRO) As IPNMLSelection
  End Interface
End Namespace
