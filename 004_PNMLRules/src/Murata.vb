Imports PNMLReductions

Namespace PNMLReductions.Murata
  ''' <summary>
  ''' t with •t = {p1}, t• = {p2}, p1 ≠ p2, p1• = {t} and •p1 ∩ •p2 = ∅: t goes, and p2 with its
  ''' tokens is fused into p1.
  ''' </summary>
  Public Class FusionOfSeriesPlaces
    Inherits PNMLReductionRule

    Friend Overrides Iterator Function Instances(ByVal view As FlowView) As IEnumerable(Of PNMLNode())
      For Each t In view.Transitions()
        Dim pre = FlowView.Pre(t)
        Dim post = FlowView.Post(t)
        If pre.Count <> 1 OrElse post.Count <> 1 Then Continue For
        Dim p1 = pre.Single()
        Dim p2 = post.Single()
        If p1 IsNot p2 AndAlso FlowView.IsExactly(FlowView.Post(p1), t) AndAlso Not FlowView.Pre(p1).Overlaps(FlowView.Pre(p2)) _
           AndAlso view.Has(t, p1, p2) Then Yield New PNMLNode() {t, p1, p2}
      Next
    End Function

    Friend Overrides Function FusedPlaces(ByVal instance As PNMLNode()) As PNMLNode()
      Return {instance(1), instance(2)}
    End Function

    Friend Overrides Sub Perform(ByVal instance As PNMLNode())
      Dim p1 = DirectCast(instance(1), PNMLPlace)
      Dim p2 = DirectCast(instance(2), PNMLPlace)
      instance(0).Delete()
      For i As Integer = 1 To p2.Marking.Count()
        p1.Marking.Add(New PNMLTokenContent())
      Next
      PNMLMergeNodes.Swallow(p1, p2)
    End Sub
  End Class

  ''' <summary>
  ''' p with •p = {t1}, p• = {t2}, t1 ≠ t2, •t2 = {p}, no token in p and (t1• \ {p}) ∩ t2• = ∅:
  ''' p goes, and t2 is fused into t1.
  ''' </summary>
  Public Class FusionOfSeriesTransitions
    Inherits PNMLReductionRule

    Friend Overrides Iterator Function Instances(ByVal view As FlowView) As IEnumerable(Of PNMLNode())
      For Each p In view.Places()
        Dim pre = FlowView.Pre(p)
        Dim post = FlowView.Post(p)
        If pre.Count <> 1 OrElse post.Count <> 1 OrElse Not p.Marking.IsEmpty() Then Continue For
        Dim t1 = pre.Single()
        Dim t2 = post.Single()
        Dim t1Rest = FlowView.Post(t1)
        t1Rest.Remove(p)
        If t1 IsNot t2 AndAlso FlowView.IsExactly(FlowView.Pre(t2), p) AndAlso Not t1Rest.Overlaps(FlowView.Post(t2)) _
           AndAlso view.Has(p, t1, t2) Then Yield New PNMLNode() {p, t1, t2}
      Next
    End Function

    Friend Overrides Sub Perform(ByVal instance As PNMLNode())
      instance(0).Delete()
      PNMLMergeNodes.Swallow(instance(1), instance(2))
    End Sub
  End Class

  ''' <summary>
  ''' p1 ≠ p2 with •p1 = •p2 = {t1} and p1• = p2• = {t2}: the place with more tokens goes (on a
  ''' tie, the second found).
  ''' </summary>
  Public Class FusionOfParallelPlaces
    Inherits PNMLReductionRule

    Friend Overrides Function Instances(ByVal view As FlowView) As IEnumerable(Of PNMLNode())
      Return view.Parallel(view.Places())
    End Function

    Friend Overrides Function FusedPlaces(ByVal instance As PNMLNode()) As PNMLNode()
      Return {instance(0), instance(1)}
    End Function

    Friend Overrides Sub Perform(ByVal instance As PNMLNode())
      Dim p1 = DirectCast(instance(0), PNMLPlace)
      Dim p2 = DirectCast(instance(1), PNMLPlace)
      If p1.Marking.Count() > p2.Marking.Count() Then p1.Delete() Else p2.Delete()
    End Sub
  End Class

  ''' <summary>t1 ≠ t2 with •t1 = •t2 = {p1} and t1• = t2• = {p2}: t2 goes.</summary>
  Public Class FusionOfParallelTransitions
    Inherits PNMLReductionRule

    Friend Overrides Function Instances(ByVal view As FlowView) As IEnumerable(Of PNMLNode())
      Return view.Parallel(view.Transitions())
    End Function

    Friend Overrides Sub Perform(ByVal instance As PNMLNode())
      instance(1).Delete()
    End Sub
  End Class

  ''' <summary>
  ''' p with •p = p• = {t} and at least one token, where t has another place: p goes. The place
  ''' alone on t stays, so that the net keeps a place.
  ''' </summary>
  Public Class EliminationOfSelfLoopPlaces
    Inherits PNMLReductionRule

    Friend Overrides Function Instances(ByVal view As FlowView) As IEnumerable(Of PNMLNode())
      Return view.SelfLoops(view.Places()).Where(Function(i) Not DirectCast(i(0), PNMLPlace).Marking.IsEmpty())
    End Function

    Friend Overrides Sub Perform(ByVal instance As PNMLNode())
      instance(0).Delete()
    End Sub
  End Class

  ''' <summary>
  ''' t with •t = t• = {p}, where p has another transition: t goes. The transition alone on p
  ''' stays, so that the net keeps a transition.
  ''' </summary>
  Public Class EliminationOfSelfLoopTransitions
    Inherits PNMLReductionRule

    Friend Overrides Function Instances(ByVal view As FlowView) As IEnumerable(Of PNMLNode())
      Return view.SelfLoops(view.Transitions())
    End Function

    Friend Overrides Sub Perform(ByVal instance As PNMLNode())
      instance(0).Delete()
    End Sub
  End Class

  ''' <summary>The six rules, one instance at a time, until none applies.</summary>
  Public Class MurataRules
    Inherits PNMLFixedPointModifier

    Public Sub New()
      MyBase.New({New PNMLConditionalOrModifier({New FusionOfSeriesPlaces(), New FusionOfSeriesTransitions(),
                                                 New FusionOfParallelPlaces(), New FusionOfParallelTransitions(),
                                                 New EliminationOfSelfLoopPlaces(), New EliminationOfSelfLoopTransitions()})})
    End Sub
  End Class
End Namespace
