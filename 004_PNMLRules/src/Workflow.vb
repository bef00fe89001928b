Imports PNMLReductions
Imports PNMLReductions.Murata

Namespace PNMLWorkflow
  ''' <summary>
  ''' On a workflow net that is not yet i → t → o, performs one instance of a Murata rule that does
  ''' not fuse i with o and leaves a workflow net: a place fused with i has no other input, one fused
  ''' with o no other output.
  ''' </summary>
  Public Class PNMLWorkflowReduction
    Inherits PNMLModifier

    Private Shared ReadOnly murata As PNMLReductionRule() = {New FusionOfSeriesPlaces(), New FusionOfSeriesTransitions(),
                                                             New FusionOfParallelPlaces(), New FusionOfParallelTransitions(),
                                                             New EliminationOfSelfLoopPlaces(), New EliminationOfSelfLoopTransitions()}

    ''' <summary>
    ''' The source place i and sink place o of a workflow net: exactly one place with no input,
    ''' exactly one with no output, and every node on a path from i to o. Nothing for another net.
    ''' </summary>
    Private Shared Function ends(ByVal net As PNMLNet) As PNMLNode()
      If net Is Nothing Then Return Nothing
      Dim nodes = net.Nodes.ToList()
      If Not nodes.All(AddressOf FlowView.IsRuleNode) Then Return Nothing
      Dim sources = nodes.OfType(Of PNMLPlace)().Where(Function(p) FlowView.Pre(p).Count = 0).ToList()
      Dim sinks = nodes.OfType(Of PNMLPlace)().Where(Function(p) FlowView.Post(p).Count = 0).ToList()
      If sources.Count <> 1 OrElse sinks.Count <> 1 Then Return Nothing
      If reached(sources(0), AddressOf FlowView.Post) < nodes.Count OrElse reached(sinks(0), AddressOf FlowView.Pre) < nodes.Count Then Return Nothing
      Return {sources(0), sinks(0)}
    End Function

    Private Shared Function reached(ByVal start As PNMLNode, ByVal nextOf As Func(Of PNMLNode, HashSet(Of PNMLNode))) As Integer
      Dim seen As New HashSet(Of PNMLNode) From {start}
      Dim todo As New Stack(Of PNMLNode)(seen)
      While todo.Count > 0
        For Each y In nextOf(todo.Pop())
          If seen.Add(y) Then todo.Push(y)
        Next
      End While
      Return seen.Count
    End Function

    Private Shared Function firstInstance(ByVal sel As IPNMLSelectionRO) As KeyValuePair(Of PNMLReductionRule, PNMLNode())
      Dim io = ends(sel.Net)
      If io Is Nothing OrElse sel.Net.Nodes.Count() = 3 Then Return Nothing
      Dim view As New FlowView(sel)
      For Each rule In murata
        For Each instance In rule.Instances(view)
          Dim fused = If(rule.FusedPlaces(instance), {})
          Dim inside As Func(Of PNMLNode, Boolean) = AddressOf instance.Contains
          If Not (fused.Contains(io(0)) AndAlso fused.Contains(io(1))) AndAlso
             (Not fused.Contains(io(0)) OrElse fused.All(Function(f) FlowView.Pre(f).All(inside))) AndAlso
             (Not fused.Contains(io(1)) OrElse fused.All(Function(f) FlowView.Post(f).All(inside))) Then
            Return New KeyValuePair(Of PNMLReductionRule, PNMLNode())(rule, instance)
          End If
        Next
      Next
      Return Nothing
    End Function

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      Return firstInstance(sel).Key IsNot Nothing
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      Dim found = firstInstance(sel)
      If found.Key IsNot Nothing Then FlowView.Change(sel, Sub() found.Key.Perform(found.Value))
    End Sub
  End Class

  ''' <summary>The workflow reduction, repeated until it no longer applies.</summary>
  Public Class PNMLWorkflowReduceAll
    Inherits PNMLFixedPointModifier

    Public Sub New()
      MyBase.New({New PNMLWorkflowReduction()})
    End Sub
  End Class
End Namespace
