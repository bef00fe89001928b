Namespace PNMLModifiers
' Super P-Workflow:  adds in source, sink with a single token.
' This is an example of a space modifier.  i.e. general

Public Class PNMLTrivialPWorkflowWithToken
    Inherits PNMLModifier

    ''' <summary>
    ''' Always applies, whatever the selection holds.
    ''' </summary>
    Protected Overrides Function applies(ByVal sel As PNML.IPNMLSelectionRO) As Boolean
        Return True
    End Function

    Protected Overrides Sub apply(ByVal sel As PNML.IPNMLSelection)

        Dim net As PNML.PNMLNet = sel.Net

        ' Without a net, the places go into a new document.
        If sel.Net Is Nothing Then
            net = New PNML.PNMLDocument()
        End If

        Dim source As New PNML.PNMLPlace(False, False, System.Drawing.Point.Empty, _
         PNML.PNMLRefOrPlace.DefaultSize, net)

        Dim sink As New PNML.PNMLPlace(False, False, System.Drawing.Point.Empty, _
         PNML.PNMLRefOrPlace.DefaultSize, net)

        sel.Add(source)
        sel.Add(sink)

        sel.AddRange(PNML.Connecting.Connect(source, sink, "outflow"))

        ' The token is added after connecting, so only the source is marked, with one token.
        source.Marking.Add(New PNML.PNMLTokenContent())

    End Sub

End Class  ' PNMLTrivialPWorkflowWithToken
End Namespace
