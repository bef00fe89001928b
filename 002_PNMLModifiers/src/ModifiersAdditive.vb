Imports PNMLUtilities
Imports PNML
Imports PNML.extensions
Imports PNML.Collections
Imports PNMLProperties

Namespace PNMLModifiers
'here we have modifiers that are derived add some new data to the net 
Public Class PNMLChangeToSubnet : Inherits PNMLModifier
    Public Sub New()
    End Sub

#Region "IPNMLModifier"
    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            For Each _node In sel.nodes
                If TypeOf _node Is PNMLProcess Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        ' Without a net nothing changes.
        If sel.net Is Nothing Then
            Return
        End If
        'here we have to propage the selection by adding to it the objects connected 
        'to the processes on the selection
        'for each refplace on the selection or adiacent (by transitions) to an element not in the selection, remove it from the selection
        For Each node In sel.Nodes.Clone
            ' The loop runs over a clone because places are removed from sel. A place stays
            ' selected only if all its adjacent subnets and transitions are selected; otherwise it
            ' remains in the net outside the page.
            If TypeOf node Is PNMLRefOrPlace Then
                Dim rp As PNMLRefOrPlace = CType(node, PNMLRefOrPlace)
                For Each sp In rp.AdjacentSubnets
                    If Not sel.Contains(sp) Then
                        sel.Remove(node)
                        Exit For
                    End If
                Next
                For Each t In rp.AdjacentTransitions
                    If Not sel.Contains(t) Then
                        sel.Remove(node)
                        Exit For
                    End If
                Next
            End If
        Next
        'remove arcs non connected to a node
        For Each el In sel.Clone
            ' An arc stays selected only if both its ends remain selected.
            If TypeOf el Is PNMLArc Then
                Dim a As PNMLArc = CType(el, PNMLArc)
                If Not (sel.Contains(a.sourceNode) AndAlso sel.Contains(a.targetNode)) Then
                    sel.Remove(el)
                End If
            End If
        Next
        'keep a temporary selection with the nodes and the elements to be moved from the original net to the new page
        Dim tmpSel As IPNMLSelection = New PNMLSelection(sel.net)
        ' tmpSel is what gets copied onto the page, and sel is what gets deleted afterwards.
        tmpSel.AddRange(sel)
        Dim firstProcess As PNMLProcess = Nothing
        Dim processCounter As Integer = 0
        For Each n In sel.nodes
            If TypeOf n Is PNMLProcess Then
                processCounter += 1
                If firstProcess Is Nothing Then
                    firstProcess = CType(n, PNMLProcess)
                End If
                ' Every arc of a selected process and both its ends go into the copy, even when
                ' outside sel, so the process keeps its connections on the page.
                For Each _arc In n.ConnectingArcsWithVirtual
                    'probably this arc should be moved on the page, too in order to connect to the included place
                    'We could put it in the selection
                    tmpSel.Add(_arc)
                    tmpSel.Add(_arc.sourceNode)
                    tmpSel.Add(_arc.targetNode)
                Next
            End If
        Next
        ' The page is placed at the center of everything copied. With exactly one process it takes
        ' that process's center, name and description instead.
        Dim p As New PNMLPage(tmpSel.Center, PNMLNode.DefaultSize, sel.net)
        If processCounter = 1 Then
            'With just one element we can put some simmetry
            p.Center = firstProcess.Center
            p.Name = firstProcess.Name
            p.Description = firstProcess.Description
        End If
        ' map maps each element of tmpSel to its copy on the page.
        Dim map As IPNMLNetElementBijection = p.net.copyFrom(tmpSel)
        For Each n In tmpSel.nodes
            If TypeOf n Is PNMLRefOrPlace Then
                Dim rp As PNMLRefOrPlace = CType(n, PNMLRefOrPlace)
                ' Copies of reference places, and of places that stay outside, become reference
                ' places to the original, so the page links to the net instead of duplicating
                ' those places.
                If TypeOf rp Is PNMLReferencePlace OrElse
                    Not sel.Contains(rp) Then
                    'we can't avoid some reference places in the net, then
                    '1-not all the adiacent elements will have to go on the page and
                    '2-not all the adiacent elements is not yet contained (in the new version we need this limitation)
                    '3-reference places connected to the outside
                    'we can avoid to create another reference place on the page to those places in case
                    'if the original place can be moved
                    Dim np As PNMLRefOrPlace = CType(map.[Of](rp), PNMLRefOrPlace)
                    'we can use the existing place to create a reference place (but to avoid loops not connected to and RP for the same place)
                    Dim nrp As New PNMLReferencePlace(np.Center, PNMLRefOrPlace.DefaultSize, rp, np.Container)
                    PNMLMergeNodes.Swallow(nrp, np)
                    'now we put a reference place in the selection
                    'the adjacent arcs will be changed automatically however their support points are lost
                    'so we put them back by copying the ones of the reference place
                    For Each arc In nrp.ConnectingArcsWithVirtual
                        CType(nrp.arc, PNMLArc).SupportPoints = arc.SupportPoints.clone
                    Next
                End If
            End If
        Next
        'remove from the net the original elements
        For Each el In sel
            ' Only elements of sel are deleted. Places pulled in through process arcs remain in
            ' the net.
            el.Delete()
        Next
        sel.Clear()
        ' Afterwards the selection holds only the new page.
        sel.Add(p)
    End Sub

#End Region
End Class 'PNMLChangeToSubnet

''' <summary>
''' Each selected transition is replaced by the page from Xor4Trans. The page and its arcs join the
''' selection; the transition and its arcs leave it.
''' </summary>
Public Class PNMLChangeToPlaceXor : Inherits PNMLModifier
    Public Sub New()
    End Sub

#Region "IPNMLModifier"
    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            ' With no transition the getter reaches its end without Return and yields False.
            For Each el In sel
                If TypeOf el Is PNMLTransition Then
                    Return True
                End If
            Next
        End Get
    End Property

    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        Dim t As PNMLTransition
        Dim p As PNMLPage
        ' The loop runs over a clone because sel changes inside it.
        For Each el In sel.Clone
            If TypeOf el Is PNMLTransition Then
                t = CType(el, PNMLTransition)
                p = PNML.Converting.Xor4Trans(CType(el, PNMLTransition))
                sel.Add(p)
                For Each ta As PNMLTransPlaceArc In p.ConnectingArcs
                    sel.Add(ta)
                Next
                For Each ta As PNMLTransPlaceArc In t.ConnectingArcs
                    sel.Remove(ta)
                Next
                ' The arcs are dropped from the selection while t still exists, before Delete.
                sel.Remove(t)
                t.Delete()
            End If
        Next
    End Sub
#End Region
End Class 'PNMLChangeToPlaceXor

'just place a token in each place of the selection
Public Class PNMLAddInitialMarking : Inherits PNMLModifier
    Public Sub New()
    End Sub

#Region "IPNMLModifier"
    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            ' True for any place, even one the filter below rejects; apply then changes nothing.
            Return sel.places.Count > 0
        End Get
    End Property

    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        Dim onlyPlaces As IPNMLSelection = New PNMLSelection(sel.net)
        For Each _p In sel.places
            ' Only places with no input arcs and no marking get one token. Places already marked
            ' or fed by an arc are left as they are.
            If _p.inputArcs.isEmpty And _p.marking.isEmpty Then
                onlyPlaces.Add(_p)
            End If
        Next
        Dim setNrOfTokens As IPNMLModifier =
            New PNMLEachElementModifier(
                New PNMLSetNrOfTokens(1)
            )
        setNrOfTokens.Apply(onlyPlaces)
    End Sub
#End Region
End Class 'PNMLAddInitialMarking
End Namespace
