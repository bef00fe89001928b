Imports PNMLReductions

Namespace PNMLReductions.Berthelot
  ''' <summary>t with •t = t• ≠ ∅: firing it leaves every marking as it was, so it goes.</summary>
  Public Class IdentityTransition
    Inherits PNMLReductionRule

    Friend Overrides Iterator Function Instances(ByVal view As FlowView) As IEnumerable(Of PNMLNode())
      For Each t In view.Transitions()
        Dim pre = FlowView.Pre(t)
        If pre.Count > 0 AndAlso pre.SetEquals(FlowView.Post(t)) Then Yield New PNMLNode() {t}
      Next
    End Function

    Friend Overrides Sub Perform(ByVal instance As PNMLNode())
      instance(0).Delete()
    End Sub
  End Class

  ''' <summary>t1 ≠ t2 with •t1 = •t2 and t1• = t2•: t2 goes.</summary>
  Public Class IdenticalTransition
    Inherits PNMLReductionRule

    Friend Overrides Function Instances(ByVal view As FlowView) As IEnumerable(Of PNMLNode())
      Return FlowView.Twins(view.Transitions())
    End Function

    Friend Overrides Sub Perform(ByVal instance As PNMLNode())
      instance(1).Delete()
    End Sub
  End Class

  ''' <summary>Both rules, one instance at a time, until neither applies.</summary>
  Public Class BerthelotRules
    Inherits PNMLFixedPointModifier

    Public Sub New()
      MyBase.New({New PNMLConditionalOrModifier({New IdentityTransition(), New IdenticalTransition()})})
    End Sub
  End Class
End Namespace
