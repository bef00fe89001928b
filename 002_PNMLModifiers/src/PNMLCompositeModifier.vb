' Modifiers built from an ordered list of members, copied from the constructor array into a
' PNMLIModifiers collection and read back through Members. The And variant runs members in turn on
' the same selection, each seeing the previous one's result; the Or variant runs the first that
' applies; the Random variant runs one applicable member chosen with the shared generator.
Imports PNML
Imports PNML.POINTS
Imports PNML.PNMLNetElement
Imports PNML.Collections
Imports System.Math

Namespace PNMLModifiers

  Public MustInherit Class PNMLCompositeModifier
    Inherits PNMLModifier

    Protected Sub New(ByVal members As IPNMLModifier())
      MyBase.New()

      _members = New PNMLModifiers.Collections.PNMLIModifiers
      For Each M As IPNMLModifier In members
        _members.Add(M)
      Next
    End Sub

    ''' <summary>
    ''' Exposed read-only, so callers can enumerate and count members but not change them.
    ''' </summary>
    Public ReadOnly Property Members() As Collections.IPNMLIModifiersCountableRO
      Get
        Return _members
      End Get
    End Property

    Protected _members As PNMLModifiers.Collections.IPNMLIModifiers

  End Class


  Public Class PNMLConditionalAndModifier
    Inherits PNMLCompositeModifier

    Public Sub New(ByVal members As IPNMLModifier())
      MyBase.New(members)
    End Sub

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      For Each m As IPNMLModifier In Members
        ' Attention executes only the first.
        Return m.Applies(sel)
      Next
      ' Reached only when there are no members.
      Return False
    End Function

    ''' <summary>
    ''' Each member is tested against the selection as left by the previous one, and the chain stops
    ''' at the first that does not apply.
    ''' </summary>
    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      For Each m As IPNMLModifier In Members
        If Not m.Applies(sel) Then Exit Sub
        m.Apply(sel)
      Next
    End Sub

  End Class


  Public Class PNMLConditionalOrModifier
    Inherits PNMLCompositeModifier

    Public Sub New(ByVal members As IPNMLModifier())
      MyBase.New(members)
    End Sub

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      For Each m As IPNMLModifier In Members
        If m.Applies(sel) Then Return True
      Next
      ' Same test as apply uses, so Applies is True exactly when apply will run some member.
      Return False
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      For Each m As IPNMLModifier In Members
        If m.Applies(sel) Then
          m.Apply(sel)
          ' Later members are skipped even if they also apply.
          Exit Sub
        End If
      Next
    End Sub

  End Class


  Public Class PNMLRandomModifier
    Inherits PNMLCompositeModifier

    Public Sub New(ByVal members As IPNMLModifier())
      MyBase.New(members)
    End Sub

    Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
      For Each m As IPNMLModifier In Members
        If m.Applies(sel) Then Return True
      Next
      Return False
    End Function

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
      ' Collects the applicable members first, so the random pick never lands on one that does not
      ' apply.
      Dim sample As New PNMLModifiers.Collections.PNMLIModifiers

      For Each m As IPNMLModifier In Members
        If m.Applies(sel) Then sample.Add(m)
      Next
      If sample.IsEmpty Then Exit Sub
      sample.Any(rndGen).Apply(sel)
    End Sub
  End Class
End Namespace
