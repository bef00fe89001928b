Imports PNMLReductions

Namespace PNMLSynthesis
  ''' <summary>
  ''' Adds a node of the other kind beside the one node selected, joined to it by one biflow
  ''' arc: the inverse of a self-loop elimination.
  ''' </summary>
  Public MustInherit Class PNMLLoopAdditionBase
    Inherits PNMLModifier

    Protected MustOverride Function isTarget(ByVal n As PNMLNode) As Boolean
    Protected MustOverride Function newNode(ByVal at As Point, ByVal net As PNMLNet) As PNMLNode

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      Return sel.Nodes.IsSingleton() AndAlso isTarget(sel.Nodes.One)
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      If Not applies(sel) Then Return
      Dim n = sel.Nodes.One
      Dim beside As New Point(n.cX + 2 * PNMLNode.DefaultSize.Width, n.cY)
      FlowView.Change(sel, Sub() Connecting.Connect(n, newNode(beside, n.Container), "biflow"))
    End Sub
  End Class

  ''' <summary>A new transition on the one place selected.</summary>
  Public Class PNMLLoopAddition
    Inherits PNMLLoopAdditionBase

    Protected Overrides Function isTarget(ByVal n As PNMLNode) As Boolean
      Return TypeOf n Is PNMLPlace
    End Function

    Protected Overrides Function newNode(ByVal at As Point, ByVal net As PNMLNet) As PNMLNode
      Return New PNMLTransition(False, at, PNMLNode.DefaultSize, net)
    End Function
  End Class

  ''' <summary>A new place with one token on the one transition selected.</summary>
  Public Class PNMLPlaceLoopAddition
    Inherits PNMLLoopAdditionBase

    Protected Overrides Function isTarget(ByVal n As PNMLNode) As Boolean
      Return TypeOf n Is PNMLTransition
    End Function

    Protected Overrides Function newNode(ByVal at As Point, ByVal net As PNMLNet) As PNMLNode
      Dim p As New PNMLPlace(False, False, at, PNMLNode.DefaultSize, net)
      p.Marking.Add(New PNMLTokenContent())
      Return p
    End Function
  End Class
End Namespace
