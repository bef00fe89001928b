Imports PNML

Namespace PNMLModifiers
  ' kan i princippet være en metode til selectionen
  ' Med denne kan man prædikere om grafen er ægte...
  Public Class PNMLContainsArcAspect
    Inherits PNMLProperties.PNMLProperty
    Public Sub New(ByVal spec As String)
      ' max one type of effectspecification to the right of place
      _arcAspect = Char.ToUpper(spec.ToCharArray(0, 1)(0))
    End Sub


    ''' <summary>
    ''' An arc counts when adding the aspect leaves its FullType unchanged, that is, when it already
    ''' carries the aspect. With no such arc the result is False.
    ''' </summary>
    Public Overloads Overrides Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean
      For Each elem As PNMLNetElement In sel
        If TypeOf elem Is PNMLArc Then
          With CType(elem, PNMLArc)
            If PNMLTransPlaceArc.WithAspect(.FullType, _arcAspect, True) = .FullType Then Return True
          End With
        End If
      Next
    End Function

    Private _arcAspect As Char
  End Class
End Namespace
