' Property that holds when the selection has at least one arc whose FullType equals the given
' string.
Imports PNML
Namespace PNMLModifiers

  Public Class PNMLContainsArcType
    Inherits PNMLProperties.PNMLProperty
    Public Sub New(ByVal arcType As String)
      _arcType = arcType
    End Sub

    ''' <summary>
    ''' Non-arc elements are skipped; if no arc matches, the function falls through and returns
    ''' False.
    ''' </summary>
    Public Overloads Overrides Function Applies(ByVal sel As IPNMLSelectionRO) As Boolean
      For Each elem As PNMLNetElement In sel
        If TypeOf elem Is PNMLArc Then
          If CType(elem, PNMLArc).FullType = _arcType Then Return True
        End If
      Next
    End Function

    Private _arcType As String
  End Class
End Namespace
