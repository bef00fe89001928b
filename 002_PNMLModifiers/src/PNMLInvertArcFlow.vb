Imports PNML

Namespace PNMLModifiers
  ''' <summary>
  ''' Swaps the consumed and produced token counts of a transition-place arc.
  ''' </summary>
  Public Class PNMLInvertArcFlow
    Inherits PNMLElementModifier
    Public Sub New()
      MyBase.New()
    End Sub
    ' The property scope is also extended to transport arcs

    Public Overrides Function applies(ByVal elem As PNMLNetElement) As Boolean
      If Not TypeOf elem Is PNMLTransPlaceArc Then Return False
      Dim arc As PNMLTransPlaceArc = CType(elem, PNMLTransPlaceArc)
      ' do not apply to links
      Return Not arc.NrTokensConsumed = arc.NrTokensProduced
    End Function

    Public Overrides Sub apply(ByVal elem As PNMLNetElement)
      If Not applies(elem) Then Exit Sub
      Dim arc As PNMLTransPlaceArc = CType(elem, PNMLTransPlaceArc)
      'Just swap the resp labels
      Dim high, low As Integer
      ' Example: consumed 2, produced 0 becomes consumed 0, produced 2. Arcs with equal counts
      ' never apply, so both branches perform a swap.
      high = Math.Max(arc.NrTokensConsumed, arc.NrTokensProduced)
      low = Math.Min(arc.NrTokensConsumed, arc.NrTokensProduced)

      If arc.NrTokensConsumed = high Then
        arc.SetNrTokensProduced(high)
        arc.SetNrTokensConsumed(low)
      Else ' Inverse does not apply for links
        arc.SetNrTokensConsumed(high)
        arc.SetNrTokensProduced(low)
      End If
    End Sub

  End Class
End Namespace
