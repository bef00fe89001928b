' Base for single-axis modifiers: keeps the direction flag given at construction, and nodeCenter
' returns a node's Y center when passed True and its X center otherwise.
Namespace PNMLModifiers

Public MustInherit Class PNMLHVAdjustment
    Inherits PNMLModifier
    Private ReadOnly _vertically As Boolean

    Protected Sub New(ByVal vertically As Boolean)
        _vertically = vertically
    End Sub

    Protected Shared Function nodeCenter(ByVal node As PNML.PNMLNode, ByVal vertically As Boolean) As Integer
        If vertically Then
            Return node.cY
        Else
            Return node.cX
        End If
    End Function

    Protected ReadOnly Property vertically() As Boolean
        Get
            Return _vertically
        End Get
    End Property

End Class
End Namespace
