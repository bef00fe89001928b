' Provides selection modifiers over a PNML net: one pair of classes links the primary element to
' the other selected elements, and one swaps selected elements for copies. PNMLConnectHere picks
' two PNMLConnectHereWithType instances by whether the primary element is a PNMLProcess. It runs
' one on the selection and the other on a clone taken beforehand, then merges the results.
' PNMLConnectHereWithType checks each element with canConnect, hands arc creation to Connecting
' and adds the returned elements to the selection. PNMLDuplicate copies the selection into its net
' and replaces the originals with their copies.
Imports PNML
Imports PNML.Collections

Namespace PNMLModifiers
    
    Public Class PNMLConnectHere : Inherits PNMLModifierWithPrimarySelector

        ''' <summary>
        ''' All four child modifiers share this instance's primary selector, so they all connect to
        ''' the same primary element; only their arc type string differs.
        ''' </summary>
        Private _inflowModifier As IPNMLModifier
        Private _outflowModifier As IPNMLModifier
        Private _rModifier As IPNMLModifier
        Private _uModifier As IPNMLModifier

        Public Sub New(ByVal primarySelector As PNMLNetElementProvider)
            MyBase.New(primarySelector)

            _inflowModifier = New PNMLConnectHereWithType(primarySelector, "inflow")
            _outflowModifier = New PNMLConnectHereWithType(primarySelector, "outflow")
            _rModifier = New PNMLConnectHereWithType(primarySelector, "R")
            _uModifier = New PNMLConnectHereWithType(primarySelector, "U")
        End Sub

        ''' <summary>
        ''' Holds when the primary exists and at least one of the two arc types chosen for its kind
        ''' (inflow or U for a process, outflow or R otherwise) can connect to some selected
        ''' element.
        ''' </summary>
        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            Dim elem As PNMLNetElement = Primary()

            If elem Is Nothing Then Return False

            If TypeOf elem Is PNMLProcess Then
                If Not _inflowModifier.Applies(sel) AndAlso
                        Not _uModifier.Applies(sel) Then

                    Return False
                End If
            Else
                If Not _outflowModifier.Applies(sel) AndAlso
                        Not _rModifier.Applies(sel) Then

                    Return False
                End If
            End If
            Return True
        End Function

        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)

            ' Repeats the applies check so that calling apply directly on a non-matching selection
            ' changes nothing.
            If Not applies(sel) Then Exit Sub

            Dim selCopy As IPNMLSelection

            ' The clone is taken before either child runs, so both children start from the
            ' original elements rather than from what the first one added.
            selCopy = sel.Clone()

            If TypeOf Primary() Is PNMLProcess Then
                _inflowModifier.Apply(sel)
                _uModifier.Apply(selCopy)
            Else
                _outflowModifier.Apply(sel)
                _rModifier.Apply(selCopy)
            End If

            ' Merges the second child's results back, so the caller's selection ends up holding
            ' the output of both arc types.
            sel.AddRange(selCopy)
        End Sub

    End Class

    Public Class PNMLConnectHereWithType : Inherits PNMLModifierWithPrimarySelector

        ''' <summary>
        ''' Allows a link only between two distinct kinds of node in the same container, neither a
        ''' comment nor an in-page. If either one is a PNMLRefOrPlace, Connecting decides, with the
        ''' place passed first. Otherwise the link is allowed only when the arc type is not a store
        ''' type.
        ''' </summary>
        Private Function canConnect(ByVal elem As PNMLNetElement) As Boolean
            Dim objOfInterest As PNMLNetElement = Primary()

            If elem Is Nothing Or objOfInterest Is Nothing Then Return False

            If elem.Container IsNot objOfInterest.Container Then Return False
            If Not TypeOf elem Is PNMLNode OrElse _
                Not TypeOf objOfInterest Is PNMLNode Then
                Return False
            End If
            If TypeOf elem Is PNMLComment OrElse _
                    TypeOf objOfInterest Is PNMLComment Then
                Return False
            End If
            If TypeOf elem Is PNMLInPage OrElse _
                    TypeOf objOfInterest Is PNMLInPage Then
                Return False
            End If

            If elem.Container IsNot objOfInterest.Container Then Return False

            If TypeOf elem Is PNMLRefOrPlace Then
                Return Connecting.CanConnect(CType(elem, PNMLRefOrPlace), CType(objOfInterest, PNMLNode), _arcType)
            ElseIf TypeOf objOfInterest Is PNMLRefOrPlace Then
                Return Connecting.CanConnect(CType(objOfInterest, PNMLRefOrPlace), CType(elem, PNMLNode), _arcType)
            Else
                Return Not PNMLTransPlaceArc.IsStoreType(_arcType)

            End If
        End Function

        Private Function connect(ByVal elem As PNMLNetElement) As IPNMLSelection
            If Not canConnect(elem) Then Return New PNMLSelection(elem.Container)

            Dim connected As IPNMLSelection
            Dim objOfInterest As PNMLNetElement = Primary()

            If Not TypeOf elem Is PNMLNode OrElse _
                Not TypeOf objOfInterest Is PNMLNode Then

                Return New PNMLSelection(elem.Container)
            End If
            ' Collects whichever of the two endpoints are place-xor pages, so their virtual arcs
            ' can be handled below.
            Dim xorPages As New PNMLPages()

            If TypeOf objOfInterest Is PNMLPage AndAlso _
                CType(objOfInterest, PNMLPage).IsPlaceXor Then

                xorPages.Add(CType(objOfInterest, PNMLPage))
            End If
            If TypeOf elem Is PNMLPage AndAlso _
                CType(elem, PNMLPage).IsPlaceXor Then

                xorPages.Add(CType(elem, PNMLPage))
            End If

            connected = Connecting.Connect(CType(elem, PNMLNode), CType(objOfInterest, PNMLNode), _arcType)

            ' For each virtual arc that touches a place-xor page, the pin is also connected to its
            ' container's single place. Then at most one boundary transition per direction is
            ' removed. For inflow, that is the first preset transition whose own preset is empty.
            ' For outflow, it is the first postset transition with an empty postset. Biflow checks
            ' both directions.
            For Each pagePlaceArc As PNMLPagePlaceArc In connected.ArcsVirtual
                If xorPages.Contains(CType(pagePlaceArc.processNode, PNMLPage)) Then
                    Dim place As PNMLPlace
                    Dim transitions As New PNMLTransitions()

                    place = pagePlaceArc.Pin.Container.place.One()


                    Connecting.Connect(place, pagePlaceArc.Pin, _arcType)
                    Select Case _arcType
                        Case "inflow", "biflow"
                            For Each trans As PNMLTransition In place.Preset
                                If trans.Preset.IsEmpty() Then
                                    transitions.Add(trans)
                                    Exit For
                                End If
                            Next

                    End Select
                    Select Case _arcType
                        Case "outflow", "biflow"
                            For Each trans As PNMLTransition In place.postset
                                If trans.postset.IsEmpty() Then
                                    transitions.Add(trans)
                                    Exit For
                                End If
                            Next
                    End Select
                    ' Walks a clone, so the loop does not depend on whether Delete alters the
                    ' list.
                    For Each transition As PNMLTransition In transitions.Clone()
                        transition.Delete()
                    Next
                End If
            Next

            Return connected
        End Function


        ''' <summary>
        ''' Arc type passed on to Connecting and compared with "inflow", "outflow" and "biflow" when
        ''' place-xor pages are handled.
        ''' </summary>
        Private _arcType As String

        Public Sub New(ByVal primarySelector As PNMLNetElementProvider, ByVal arcType As String)
            MyBase.New(primarySelector)
            _arcType = arcType
        End Sub

        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            For Each elem As PNMLNetElement In sel
                If canConnect(elem) Then Return True
            Next

            Return False
        End Function

        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)

            ' Iterates a clone because connect results are added to sel inside the loop; elements
            ' added this way are not themselves connected again.
            For Each elem As PNMLNetElement In sel.Clone()
                sel.AddRange(connect(elem))
            Next
        End Sub
    End Class

    Public Class PNMLDuplicate
        Inherits PNMLModifier

        Public Sub New()
            MyBase.New()
        End Sub
        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            Return Not sel.Nodes.IsEmpty()
        End Function

        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            Dim net As PNMLNet = sel.Net
            ' The bijection maps each original element to its copy, and the loop below uses it for
            ' lookups.
            Dim bijection As PNMLNetElementBijection = net.CopyFrom(sel)

            ' Snapshot of the originals. It is needed both to iterate while sel grows and to know
            ' which elements to remove afterwards. For example, {a, b} becomes {a, b, a', b'} and
            ' then {a', b'}.
            Dim selCopy As IPNMLSelectionRO = sel.Clone
            For Each elem As PNMLNetElement In selCopy
                sel.Add(bijection.Of(elem))
            Next

            ' remove old elements from the selection
            sel.RemoveRange(selCopy)
        End Sub

    End Class

End Namespace
