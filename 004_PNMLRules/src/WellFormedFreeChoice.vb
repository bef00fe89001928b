Imports System.Numerics
Imports PNMLReductions

Namespace wellformedfreechoice
  ''' <summary>
  ''' φA: a place s and a transition t with s• = {t}, •t = {s}, •s ≠ ∅, t• ≠ ∅ and no arc yet from
  ''' any u in •s to any r in t•. s and t go; every u in •s gets an arc to every r in t•.
  ''' </summary>
  Public Class PNMLAbstractionRule
    Inherits PNMLReductionRule

    Friend Overrides Iterator Function Instances(ByVal view As FlowView) As IEnumerable(Of PNMLNode())
      For Each s In view.Places()
        Dim post = FlowView.Post(s)
        If post.Count <> 1 Then Continue For
        Dim t = post.Single()
        Dim inputs = FlowView.Pre(s)
        Dim outputs = FlowView.Post(t)
        If FlowView.IsExactly(FlowView.Pre(t), s) AndAlso inputs.Count > 0 AndAlso outputs.Count > 0 AndAlso
           Not inputs.Any(Function(u) FlowView.Post(u).Overlaps(outputs)) AndAlso view.Has(t) Then Yield New PNMLNode() {s, t}
      Next
    End Function

    Friend Overrides Sub Perform(ByVal instance As PNMLNode())
      Dim inputs = FlowView.Pre(instance(0))
      Dim outputs = FlowView.Post(instance(1))
      instance(0).Delete()
      instance(1).Delete()
      For Each u In inputs
        For Each r In outputs
          Connecting.Connect(u, r, "outflow")
        Next
      Next
    End Sub
  End Class

  ''' <summary>
  ''' On a free-choice net, repeats φA, φS and φT until none applies. φS removes a place whose row
  ''' of the incidence matrix is a non-negative combination of the other places' rows, φT a
  ''' transition whose column is one of the other transitions' columns; neither removes the last
  ''' place or transition, nor splits the net. A well-formed free-choice net ends as one place and
  ''' one transition joined both ways.
  ''' </summary>
  Public Class WellFormedFreeChoiceReduction
    Inherits PNMLModifier

    Private Shared ReadOnly abstraction As New PNMLAbstractionRule()

    ''' <summary>For every two transitions, •t ∩ •u ≠ ∅ implies •t = •u.</summary>
    Private Shared Function isFreeChoice(ByVal view As FlowView) As Boolean
      Dim presets = view.Transitions().Select(Function(t) FlowView.Pre(t)).ToList()
      Return presets.All(Function(a) presets.All(Function(b) Not a.Overlaps(b) OrElse a.SetEquals(b)))
    End Function

    ''' <summary>A place (φS) or transition (φT) that may go, or Nothing.</summary>
    Private Shared Function linearlyDependent(ByVal view As FlowView) As PNMLNode
      Dim places = view.Places()
      Dim transitions = view.Transitions()
      Dim row = Function(s As PNMLPlace) transitions.Select(Function(t) FlowView.Incidence(s, t)).ToArray()
      Dim column = Function(t As PNMLTransition) places.Select(Function(s) FlowView.Incidence(s, t)).ToArray()
      If places.Count > 1 Then
        For Each s In places
          Dim others = places.Where(Function(x) x IsNot s).Select(row).ToList()
          If view.StaysConnectedWithout(s) AndAlso IsNonNegativeCombination(row(s), others) Then Return s
        Next
      End If
      If transitions.Count > 1 Then
        For Each t In transitions
          Dim others = transitions.Where(Function(x) x IsNot t).Select(column).ToList()
          If view.StaysConnectedWithout(t) AndAlso IsNonNegativeCombination(column(t), others) Then Return t
        Next
      End If
      Return Nothing
    End Function

    ''' <summary>Performs one step of the reduction; False when none applies.</summary>
    Private Shared Function reduceOnce(ByVal sel As IPNMLSelectionRO, ByVal reallyDoIt As Boolean) As Boolean
      Dim view As New FlowView(sel)
      If Not isFreeChoice(view) Then Return False
      Dim instance = abstraction.Instances(view).FirstOrDefault()
      Dim dependent As PNMLNode = If(instance Is Nothing, linearlyDependent(view), Nothing)
      If instance Is Nothing AndAlso dependent Is Nothing Then Return False
      If reallyDoIt Then
        FlowView.Change(CType(sel, IPNMLSelection), Sub()
                                                       If instance IsNot Nothing Then abstraction.Perform(instance) Else dependent.Delete()
                                                     End Sub)
      End If
      Return True
    End Function

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      Return reduceOnce(sel, False)
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      While reduceOnce(sel, True)
      End While
    End Sub

    ''' <summary>
    ''' Whether target = Σ λᵢ othersᵢ for some rational λᵢ ≥ 0, decided exactly by the first phase of
    ''' the simplex method (Bland's rule) over fractions.
    ''' </summary>
    Friend Shared Function IsNonNegativeCombination(ByVal target As Integer(), ByVal others As List(Of Integer())) As Boolean
      Dim m As Integer = target.Length
      Dim n As Integer = others.Count
      ' Rows: a(i, j) for j < n, an artificial variable per row at n + i, right-hand side last.
      Dim a(m, n + m) As Fraction
      Dim basis(m - 1) As Integer
      For i As Integer = 0 To m - 1
        Dim sign As Integer = If(target(i) < 0, -1, 1)
        For j As Integer = 0 To n + m
          a(i, j) = Fraction.Zero
        Next
        For j As Integer = 0 To n - 1
          a(i, j) = New Fraction(sign * others(j)(i))
        Next
        a(i, n + i) = Fraction.One
        a(i, n + m) = New Fraction(sign * target(i))
        basis(i) = n + i
      Next
      ' The last row: the sum w of the artificial variables as w = w0 + Σ cⱼ xⱼ over the
      ' non-basic ones, kept as the cⱼ and -w0 so that a pivot updates it like any other row.
      For j As Integer = 0 To n + m
        a(m, j) = Fraction.Zero
        If j < n OrElse j = n + m Then
          For i As Integer = 0 To m - 1
            a(m, j) = a(m, j) - a(i, j)
          Next
        End If
      Next
      Do
        Dim entering As Integer = -1
        For j As Integer = 0 To n + m - 1
          If a(m, j).Sign < 0 Then entering = j : Exit For
        Next
        If entering < 0 Then Exit Do
        Dim leaving As Integer = -1
        For i As Integer = 0 To m - 1
          If a(i, entering).Sign <= 0 Then Continue For
          If leaving < 0 Then leaving = i : Continue For
          Dim c = (a(i, n + m) / a(i, entering)).CompareTo(a(leaving, n + m) / a(leaving, entering))
          If c < 0 OrElse (c = 0 AndAlso basis(i) < basis(leaving)) Then leaving = i
        Next
        If leaving < 0 Then Exit Do
        Dim pivot = a(leaving, entering)
        For j As Integer = 0 To n + m
          a(leaving, j) = a(leaving, j) / pivot
        Next
        For i As Integer = 0 To m
          If i = leaving OrElse a(i, entering).Sign = 0 Then Continue For
          Dim factor = a(i, entering)
          For j As Integer = 0 To n + m
            a(i, j) = a(i, j) - factor * a(leaving, j)
          Next
        Next
        basis(leaving) = entering
      Loop
      Return a(m, n + m).Sign = 0
    End Function
  End Class

  ''' <summary>An exact rational number.</summary>
  Friend Structure Fraction
    Implements IComparable(Of Fraction)

    Public ReadOnly Numerator As BigInteger
    Public ReadOnly Denominator As BigInteger

    Public Shared ReadOnly Zero As New Fraction(0)
    Public Shared ReadOnly One As New Fraction(1)

    Public Sub New(ByVal n As BigInteger)
      Me.New(n, BigInteger.One)
    End Sub

    Public Sub New(ByVal n As BigInteger, ByVal d As BigInteger)
      If d.Sign < 0 Then
        n = -n
        d = -d
      End If
      Dim g = BigInteger.GreatestCommonDivisor(n, d)
      If g.IsZero Then g = BigInteger.One
      Numerator = n / g
      Denominator = d / g
    End Sub

    Public ReadOnly Property Sign As Integer
      Get
        Return Numerator.Sign
      End Get
    End Property

    Public Shared Operator +(ByVal x As Fraction, ByVal y As Fraction) As Fraction
      Return New Fraction(x.Numerator * y.Denominator + y.Numerator * x.Denominator, x.Denominator * y.Denominator)
    End Operator

    Public Shared Operator -(ByVal x As Fraction) As Fraction
      Return New Fraction(-x.Numerator, x.Denominator)
    End Operator

    Public Shared Operator -(ByVal x As Fraction, ByVal y As Fraction) As Fraction
      Return x + (-y)
    End Operator

    Public Shared Operator *(ByVal x As Fraction, ByVal y As Fraction) As Fraction
      Return New Fraction(x.Numerator * y.Numerator, x.Denominator * y.Denominator)
    End Operator

    Public Shared Operator /(ByVal x As Fraction, ByVal y As Fraction) As Fraction
      Return New Fraction(x.Numerator * y.Denominator, x.Denominator * y.Numerator)
    End Operator

    Public Function CompareTo(ByVal other As Fraction) As Integer Implements IComparable(Of Fraction).CompareTo
      Return (Me - other).Sign
    End Function
  End Structure
End Namespace
