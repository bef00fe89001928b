Imports PNML
Namespace PNMLModifiers
    Partial Public MustInherit Class PNMLHVAdjustment
        Inherits PNMLModifier
        ''' <summary>
        ''' Read-only, so the axis chosen at construction stays fixed for the modifier's whole
        ''' lifetime.
        ''' </summary>
        Protected ReadOnly Property vertically() As Boolean
            Get
                Return _vertically
            End Get
        End Property
        ''' <summary>
        ''' Protected, so only derived adjustments pick the axis, and only when they are created.
        ''' </summary>
        Protected Sub New(ByVal vertically As Boolean)
            _vertically = vertically
        End Sub
        ''' <summary>
        ''' Align calls this with Not vertically, Distribute with vertically itself.
        ''' </summary>
        Protected Shared Function nodeCenter(ByVal node As PNMLNode, _
                                ByVal vertically As Boolean) As Integer
            ' True returns the node's cY and False its cX, so one flag selects which centre
            ' coordinate is used.
            If vertically Then
                Return node.cY
            Else
                Return node.cX
            End If
        End Function
    End Class
End Namespace
