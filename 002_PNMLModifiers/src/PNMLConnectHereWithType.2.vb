' Connects each element of a selection to the primary element with arcs of one type, fixed at
' construction. canConnect decides per element whether the pair is allowed: both must be distinct
' nodes in the same container, and neither may be a comment or an in-page. Where either side is a
' place or reference, the Connecting rules for that arc type decide. connect creates the arcs, and
' for pages flagged IsPlaceXor it also links a place from the pin's container and deletes dangling
' transitions. apply walks a clone of the selection and adds every connection result to the
' selection itself.
Imports PNML
Imports PNML.Collections

Namespace PNMLModifiers
Public Class PNMLConnectHereWithType
    Inherits PNMLModifierWithPrimarySelector

#Region "Constructor"
    Public Sub New(ByVal primarySelector As PNMLNetElementProvider, ByVal arcType As String)
        MyBase.New(primarySelector)
        _arcType = arcType
    End Sub
#End Region

#Region "Private"
    Private ReadOnly Property canConnect(ByVal elem As PNMLNetElement) As Boolean
        Get
            Dim primaryElem As PNMLNetElement = Me.Primary
            ' Uses Or rather than OrElse, so both null tests are evaluated before the result is
            ' known.
            If elem Is Nothing Or primaryElem Is Nothing Then Return False
            If elem.Container IsNot primaryElem.Container Then Return False
            If Not (TypeOf (elem) Is PNMLNode) OrElse Not (TypeOf (primaryElem) Is PNMLNode) Then Return False
            If TypeOf (elem) Is PNMLComment OrElse TypeOf (primaryElem) Is PNMLComment Then Return False
            If TypeOf (elem) Is PNMLInPage OrElse TypeOf (primaryElem) Is PNMLInPage Then Return False
            If elem Is primaryElem Then Return False
            If elem.Container IsNot primaryElem.Container Then Return False
            ' Whichever of the pair is the place or reference is passed first to
            ' Connecting.CanConnect, and the other node second, regardless of which one is the
            ' primary.
            If TypeOf (elem) Is PNMLRefOrPlace Then
                Return Connecting.CanConnect(CType(elem, PNMLRefOrPlace), CType(primaryElem, PNMLNode), _arcType)
            End If
            If TypeOf (primaryElem) Is PNMLRefOrPlace Then
                Return Connecting.CanConnect(CType(primaryElem, PNMLRefOrPlace), CType(elem, PNMLNode), _arcType)
            End If
            ' When neither node is a place or reference, the pair can connect only if the arc type
            ' is not a store type.
            Return Not PNMLTransPlaceArc.IsStoreType(_arcType)
        End Get
    End Property

    Private Function connect(ByVal elem As PNMLNetElement) As IPNMLSelection
        ' A refused element yields an empty selection in its container, so apply can add every
        ' result without checking it.
        If Not canConnect(elem) Then Return New PNMLSelection(elem.Container)

        Dim answer As IPNMLSelection
        Dim primaryElem As PNMLNetElement = Me.Primary
        If Not (TypeOf (elem) Is PNMLNode) OrElse Not (TypeOf (primaryElem) Is PNMLNode) Then
            Return New PNMLSelection(elem.Container)
        End If

        ' Records which of the two nodes are pages with IsPlaceXor set; only virtual arcs whose
        ' processNode is one of these get the extra place handling below.
        Dim xorPages As New PNMLPages
        If TypeOf (primaryElem) Is PNMLPage AndAlso CType(primaryElem, PNMLPage).IsPlaceXor Then
            xorPages.Add(CType(primaryElem, PNMLPage))
        End If
        If TypeOf (elem) Is PNMLPage AndAlso CType(elem, PNMLPage).IsPlaceXor Then
            xorPages.Add(CType(elem, PNMLPage))
        End If

        answer = Connecting.Connect(CType(elem, PNMLNode), CType(primaryElem, PNMLNode), _arcType)

        For Each a As PNMLPagePlaceArc In answer.ArcsVirtual
            If xorPages.Contains(CType(a.processNode, PNMLPage)) Then
                ' Takes a place from the container of the arc's pin and connects it to the pin
                ' with the same arc type as the main connection.
                Dim p As PNMLPlace = CType(a.Pin, PNMLNetElement).Container.place.One
                Connecting.Connect(p, CType(a.Pin, PNMLNode), _arcType)
                Dim toDelete As New PNMLTransitions
                ' For inflow and biflow, marks the first transition in p's preset whose own preset
                ' is empty. For outflow and biflow, the block below marks the first one in p's
                ' postset with an empty postset, so biflow can mark up to two transitions.
                Select Case _arcType
                    Case "inflow", "biflow"
                        For Each t As PNMLTransition In p.Preset
                            If t.Preset.IsEmpty() Then
                                toDelete.Add(t)
                                Exit For
                            End If
                        Next
                End Select
                Select Case _arcType
                    Case "outflow", "biflow"
                        For Each t As PNMLTransition In p.Postset
                            If t.Postset.IsEmpty() Then
                                toDelete.Add(t)
                                Exit For
                            End If
                        Next
                End Select
                For Each t As PNMLTransition In CType(toDelete.Clone(), PNMLTransitionSequence)
                    t.Delete()
                Next
            End If
        Next

        Return answer
    End Function
#End Region

#Region "Overrides"
    Protected Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            ' True as soon as any selected element can connect; an empty selection gives False.
            For Each elem As PNMLNetElement In sel
                If canConnect(elem) Then Return True
            Next
            Return False
        End Get
    End Property

    Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
        ' Enumerates a clone because sel grows inside the loop, so arcs added during this pass are
        ' not themselves connected.
        For Each elem As PNMLNetElement In sel.Clone()
            sel.AddRange(connect(elem))
        Next
    End Sub
#End Region

    Private _arcType As String

End Class
End Namespace
