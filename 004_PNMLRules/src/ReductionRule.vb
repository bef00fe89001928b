Namespace PNMLReductions
  ''' <summary>
  ''' The net the rules see: the selected places that are not stores and transitions that are not
  ''' XOR, whose every arc is a channel arc moving at most one token to or from another such node.
  ''' The flow goes from a place to each transition taking its tokens and from a transition to
  ''' each place it puts tokens in.
  ''' </summary>
  Friend Class FlowView
    Private ReadOnly _nodes As List(Of PNMLNode)

    Public Sub New(ByVal sel As IPNMLSelectionRO)
      _nodes = sel.Nodes.Where(AddressOf IsRuleNode).ToList()
    End Sub

    Public ReadOnly Property Nodes As List(Of PNMLNode)
      Get
        Return _nodes
      End Get
    End Property

    Public Function Places() As List(Of PNMLPlace)
      Return _nodes.OfType(Of PNMLPlace)().ToList()
    End Function

    Public Function Transitions() As List(Of PNMLTransition)
      Return _nodes.OfType(Of PNMLTransition)().ToList()
    End Function

    ''' <summary>Whether every node named is in the view.</summary>
    Public Function Has(ByVal ParamArray named As PNMLNode()) As Boolean
      Return named.All(Function(n) _nodes.Contains(n))
    End Function

    Private Shared Function isRuleKind(ByVal n As PNMLNode) As Boolean
      If TypeOf n Is PNMLTransition Then Return Not DirectCast(n, PNMLTransition).IsXor
      If TypeOf n Is PNMLPlace Then Return Not DirectCast(n, PNMLPlace).IsStore
      Return False
    End Function

    Public Shared Function IsRuleNode(ByVal n As PNMLNode) As Boolean
      If Not isRuleKind(n) Then Return False
      For Each a As PNMLArc In n.ConnectingArcsWithVirtual
        Dim arc = TryCast(a, PNMLTransPlaceArc)
        If arc Is Nothing OrElse Not PNMLTransPlaceArc.IsDirectedChannelType(arc.FullType) Then Return False
        If arc.NrTokensConsumed > 1 OrElse arc.NrTokensProduced > 1 Then Return False
        If Not isRuleKind(arc.placeNode) OrElse Not isRuleKind(arc.transNode) Then Return False
      Next
      Return True
    End Function

    ''' <summary>•x: the nodes with an arc of the flow into x.</summary>
    Public Shared Function Pre(ByVal x As PNMLNode) As HashSet(Of PNMLNode)
      Dim result As New HashSet(Of PNMLNode)
      For Each a As PNMLTransPlaceArc In x.ConnectingArcs
        If TypeOf x Is PNMLPlace AndAlso a.NrTokensProduced > 0 Then result.Add(a.transNode)
        If TypeOf x Is PNMLTransition AndAlso a.NrTokensConsumed > 0 Then result.Add(a.placeNode)
      Next
      Return result
    End Function

    ''' <summary>x•: the nodes with an arc of the flow from x.</summary>
    Public Shared Function Post(ByVal x As PNMLNode) As HashSet(Of PNMLNode)
      Dim result As New HashSet(Of PNMLNode)
      For Each a As PNMLTransPlaceArc In x.ConnectingArcs
        If TypeOf x Is PNMLPlace AndAlso a.NrTokensConsumed > 0 Then result.Add(a.transNode)
        If TypeOf x Is PNMLTransition AndAlso a.NrTokensProduced > 0 Then result.Add(a.placeNode)
      Next
      Return result
    End Function

    ''' <summary>Each pair of the nodes, in their order, with the same preset and the same postset.</summary>
    Public Shared Iterator Function Twins(Of T As PNMLNode)(ByVal nodes As List(Of T)) As IEnumerable(Of PNMLNode())
      For i As Integer = 0 To nodes.Count - 1
        Dim pre = FlowView.Pre(nodes(i))
        Dim post = FlowView.Post(nodes(i))
        For j As Integer = i + 1 To nodes.Count - 1
          If FlowView.Pre(nodes(j)).SetEquals(pre) AndAlso FlowView.Post(nodes(j)).SetEquals(post) Then Yield New PNMLNode() {nodes(i), nodes(j)}
        Next
      Next
    End Function

    ''' <summary>Twins with one node before and one after them, all four in the view.</summary>
    Public Iterator Function Parallel(Of T As PNMLNode)(ByVal nodes As List(Of T)) As IEnumerable(Of PNMLNode())
      For Each pair In Twins(nodes)
        Dim pre = FlowView.Pre(pair(0))
        Dim post = FlowView.Post(pair(0))
        If pre.Count = 1 AndAlso post.Count = 1 AndAlso Has(pre.Single(), post.Single()) Then Yield {pair(0), pair(1), pre.Single(), post.Single()}
      Next
    End Function

    ''' <summary>
    ''' Each x of the nodes with •x = x• = {y}, where y is in the view and has another neighbour:
    ''' {x, y}.
    ''' </summary>
    Public Iterator Function SelfLoops(Of T As PNMLNode)(ByVal nodes As List(Of T)) As IEnumerable(Of PNMLNode())
      For Each x In nodes
        Dim pre = FlowView.Pre(x)
        If pre.Count <> 1 OrElse Not FlowView.Post(x).SetEquals(pre) Then Continue For
        Dim y = pre.Single()
        If FlowView.Pre(y).Union(FlowView.Post(y)).Count() > 1 AndAlso Has(y) Then Yield New PNMLNode() {x, y}
      Next
    End Function

    Public Shared Function IsExactly(ByVal nodes As HashSet(Of PNMLNode), ByVal ParamArray members As PNMLNode()) As Boolean
      Return nodes.SetEquals(members)
    End Function

    ''' <summary>Tokens t puts into s less the tokens it takes from s.</summary>
    Public Shared Function Incidence(ByVal s As PNMLPlace, ByVal t As PNMLTransition) As Integer
      Dim sum As Integer = 0
      For Each a As PNMLTransPlaceArc In s.ConnectingArcs
        If a.transNode Is t Then sum += a.NrTokensProduced - a.NrTokensConsumed
      Next
      Return sum
    End Function

    ''' <summary>Whether the view less the nodes left out still hangs together.</summary>
    Public Function StaysConnectedWithout(ByVal leftOut As PNMLNode) As Boolean
      Dim rest = _nodes.Where(Function(n) n IsNot leftOut).ToList()
      If rest.Count = 0 Then Return True
      Dim reached As New HashSet(Of PNMLNode) From {rest(0)}
      Dim todo As New Stack(Of PNMLNode)(reached)
      While todo.Count > 0
        Dim x = todo.Pop()
        For Each y In Pre(x).Concat(Post(x))
          If rest.Contains(y) AndAlso reached.Add(y) Then todo.Push(y)
        Next
      End While
      Return reached.Count = rest.Count
    End Function

    ''' <summary>
    ''' Runs change, then takes what it deleted out of sel and puts what it made into it.
    ''' </summary>
    Public Shared Sub Change(ByVal sel As IPNMLSelection, ByVal change As Action)
      Dim net = sel.Net
      Dim before As New HashSet(Of PNMLNetElement)(CType(net.ContentAsSelection, PNMLSelection))
      change()
      Dim after = net.ContentAsSelection
      sel.RemoveRange(sel.Except(after))
      sel.AddRange(after.OnlyRW(Function(e) Not before.Contains(e)))
    End Sub
  End Class

  ''' <summary>
  ''' A reduction rule: applies when one of its instances lies in the selection's view, and apply
  ''' performs the first one found.
  ''' </summary>
  Public MustInherit Class PNMLReductionRule
    Inherits PNMLModifier

    ''' <summary>Each instance as the nodes it names.</summary>
    Friend MustOverride Function Instances(ByVal view As FlowView) As IEnumerable(Of PNMLNode())

    Friend MustOverride Sub Perform(ByVal instance As PNMLNode())

    ''' <summary>The two places an instance fuses into one; Nothing for a rule fusing none.</summary>
    Friend Overridable Function FusedPlaces(ByVal instance As PNMLNode()) As PNMLNode()
      Return Nothing
    End Function

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      Return Instances(New FlowView(sel)).Any()
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      Dim instance = Instances(New FlowView(sel)).FirstOrDefault()
      If instance IsNot Nothing Then FlowView.Change(sel, Sub() Perform(instance))
    End Sub
  End Class
End Namespace
