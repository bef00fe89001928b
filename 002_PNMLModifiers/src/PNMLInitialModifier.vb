' Runs the wrapped modifier only when the selection has no net or its net is empty.
Imports PNML
Imports System.Math

Namespace PNMLModifiers

  Public Class PNMLInitialModifier

    Inherits PNMLSelConditionalModifier

    Public Sub New(ByVal m As IPNMLModifier)
      MyBase.New(m, New PNMLSelectionPredicate(AddressOf netIsEmpty))
    End Sub

    ''' <summary>
    ''' Shared method, so the predicate needs no instance state.
    ''' </summary>
    Private Shared Function netIsEmpty(ByVal sel As IPNMLSelectionRO) As Boolean
      Return sel.Net Is Nothing OrElse sel.Net.IsEmpty
    End Function


  End Class

End Namespace
