' Base for modifiers working along one axis, which is fixed at construction; nodeCenter returns a
' node's center Y when the flag is set and its center X otherwise.
Imports PNML

Namespace PNMLModifiers
    Public MustInherit Class PNMLHVAdjustment
        Inherits PNMLModifier

        Protected ReadOnly Property vertically() As Boolean
            Get
                Return _vertically
            End Get
        End Property
        Private ReadOnly _vertically As Boolean

        Protected Sub New(ByVal vertically As Boolean)
            _vertically = vertically
        End Sub

        Protected Shared Function nodeCenter(ByVal node As PNMLNode, ByVal vertically As Boolean) As Integer
            Return If(vertically, node.cY, node.cX)
        End Function

    End Class
End Namespace
