Imports PNML

Namespace PNMLModifiers

Public Class PNMLChangeStoreArcAspect
  Inherits PNMLElementModifier
  Sub New(ByVal spec As String)
    ' spec must have at least three characters, plus one more after a "non" prefix. Example:
    ' "nonread" removes aspect R, and "read" adds R.
    If spec.Substring(0, 3) = "non" Then
      _wanted = False
      spec = spec.Substring(3)
    Else
      _wanted = True
    End If
    _aspect = Char.ToUpper(spec.ToCharArray(0, 1)(0))
  End Sub

  'Ændrer en transitionplaceArc til at vinde andet aspekt eller uden det spec. Aspekt
  ' hvis alt i orden, ellers ikke
  Public Overrides Function applies(ByVal elem As PNMLNetElement) As Boolean
    If Not TypeOf elem Is PNMLArc Then Return False
    Dim arc As PNMLArc = CType(elem, PNMLArc)
    ' max one type of effectspecification to the right of place
    If Not PNMLTransPlaceArc.IsStoreType(arc.FullType) Then Return False

    Return Not arc.FullType = PNMLTransPlaceArc.WithAspect(arc.FullType, _aspect, _wanted)
  End Function

  Public Overrides Sub apply(ByVal elem As PNMLNetElement)
    If Not applies(elem) Then Exit Sub
    If TypeOf elem Is PNMLTransPlaceArc Then
      With CType(elem, PNMLTransPlaceArc)
        .SetFullType(PNMLTransPlaceArc.WithAspect(.FullType, _aspect, _wanted))
      End With
    ElseIf TypeOf elem Is PNMLPagePlaceArc Then
      With CType(elem, PNMLPagePlaceArc)
        ' For an arc to a page, the aspect is set on every arc connected to the pinned place,
        ' references included, and not on this arc.
        For Each arc As PNMLTransPlaceArc In .Pin.ConnectingArcsInclRefs
          arc.SetFullType(PNMLTransPlaceArc.WithAspect(arc.FullType, _aspect, _wanted))
        Next
      End With
    End If
  End Sub

  Private _aspect As Char
  Private _wanted As Boolean
End Class

End Namespace
