'PNMLModifiers: unary operations on PNMLed objects

Imports System.Drawing
Imports PNML

Namespace PNMLModifiers

    '''<summary>Nettoyer la sélection</summary>
    Public Class PNMLClearSelection
        Inherits PNMLModifier

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            ' An empty selection has nothing to clear.
            Return Not sel.IsEmpty
        End Function
        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            sel.Clear()
        End Sub
    End Class

    '''<summary>remplace chaque bordure de la sélection par le cycle complet de ses bordures</summary>
    Public Class PNMLExtendWithDuals
        Inherits PNMLModifier

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The connector reads its target through Current. apply sets _current before each Execute,
        ''' so every call works on the node being processed.
        ''' </summary>
        Private _connector As IPNMLModifier = New PNMLAddedOrOriginal(New PNMLConnectHere(AddressOf Current))
        Private Function Current() As PNMLNetElement
            Return _current
        End Function
        Private _current As PNMLNetElement

        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            ' True as soon as the selection holds a transition or a reference-or-place node.
            For Each aNode As PNMLNode In sel.Nodes
                If TypeOf aNode Is PNMLTransition OrElse TypeOf aNode Is PNMLRefOrPlace Then Return True
            Next aNode
            Return False
        End Function
        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            ' Results are collected in a separate selection and swapped into sel at the end, so
            ' sel is not changed while its nodes are being enumerated.
            Dim newSel As IPNMLSelection = New PNMLSelection(sel.Net)
            For Each aNode As PNMLNode In sel.Nodes
                If TypeOf aNode Is PNMLTransition OrElse TypeOf aNode Is PNMLRefOrPlace Then
                    _current = aNode
                    For Each childElement As PNMLNetElement In Me._connector.Execute(New PNMLSelection(aNode))
                        If TypeOf childElement Is PNMLArc Then
                            Dim arc As PNMLArc = childElement
                            ' An arc that ends at the node is deleted rather than selected.
                            If arc.targetNode Is aNode Then
                                arc.Delete() ' A new one will be created. So select the new one, not the old one.
                            Else
                                newSel.Add(arc)
                            End If
                        Else
                            newSel.Add(childElement)
                        End If
                    Next childElement
                End If
            Next aNode
            sel.Clear()
            sel.AddRange(newSel)
        End Sub
    End Class

    '''<summary>Fusioner les transPlaceArcs redondants de la sélection</summary>
    Public Class PNMLMergeArcs
        Inherits PNMLModifier

        '''<summary>constructeur</summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Returns the first arc on the same place whose transition matches, whose type can be
        ''' combined and which coincides. This can be the arc itself, which is why callers check
        ''' arc2 IsNot arc1.
        ''' </summary>
        Private Shared Function arcToMergeWith(ByVal arc As PNMLTransPlaceArc) As PNMLTransPlaceArc
            For Each other As PNMLTransPlaceArc In arc.placeNode.ConnectingArcs
                If arc.transNode Is other.transNode _
             AndAlso PNML.PNMLTransPlaceArc.CanCombineTypes(arc.FullType, other.FullType) _
             AndAlso arc.CoincidesWith(other) Then Return other
            Next other
            Return Nothing
        End Function
        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            For Each aNetElement As PNMLNetElement In sel
                If TypeOf aNetElement Is PNMLTransPlaceArc Then
                    Dim arc1 As PNMLTransPlaceArc = aNetElement
                    Dim arc2 As PNMLTransPlaceArc = arcToMergeWith(arc1)
                    If arc2 IsNot Nothing AndAlso arc2 IsNot arc1 Then Return True
                End If
            Next aNetElement
            Return False
        End Function
        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            ' Pairs are gathered first and merged afterwards, so deleting arcs does not disturb
            ' the enumeration of sel. Each selected arc maps to the arc it will be folded into.
            Dim toMerge As New Hashtable
            For Each aNetElement As PNMLNetElement In sel
                If TypeOf aNetElement Is PNMLTransPlaceArc Then
                    Dim arc1 As PNMLTransPlaceArc = aNetElement
                    Dim arc2 As PNMLTransPlaceArc = arcToMergeWith(arc1)
                    If arc2 IsNot Nothing AndAlso arc2 IsNot arc1 Then toMerge(aNetElement) = arc2
                End If
            Next aNetElement
            For Each arc1 As PNMLTransPlaceArc In toMerge.Keys
                Dim arc2 As PNMLTransPlaceArc = toMerge(arc1)
                ' add values
                If PNML.PNMLTransPlaceArc.IsDirectedChannelType(arc1.FullType) Then
                    arc2.SetNrTokensConsumed(arc1.NrTokensConsumed + arc2.NrTokensConsumed)
                    arc2.SetNrTokensProduced(arc1.NrTokensProduced + arc2.NrTokensProduced)
                Else
                    arc2.SetFullType(PNML.PNMLTransPlaceArc.CombinedTypes(arc1.FullType, arc2.FullType))
                End If
                ' replace in sel addingly
                sel.Remove(arc1)
                ' The surviving arc takes the removed arc's place in the selection.
                sel.Add(arc2)
                ' delete arc1
                arc1.Delete()
            Next arc1
        End Sub
    End Class

    '''<summary>fusionner les noeuds de la sélection ayant même nom</summary>
    Public Class PNMLMergeNodes
        Inherits PNMLModifier

        ''' <summary>
        ''' Allows a merge only between distinct nodes of the same concrete type with equal IsStore
        ''' or IsXor, and never for comments, in-pages or pages. A reference place can eat another
        ''' reference place only when both share the same Ref and have combinable arc types. It can
        ''' eat a plain place only if that place has no arcs (when the eater is referred to) or
        ''' exactly one arc (otherwise). Every other eater is accepted.
        ''' </summary>
        Public Shared Function CanSwallow(ByVal eater As PNMLNode, ByVal food As PNMLNode) As Boolean
            ' interdire les transitions âme sans corporalité
            If eater Is Nothing OrElse food Is Nothing Then Return False
            If food Is eater Then Return False
            If Not food.GetType Is eater.GetType Then Return False
            If TypeOf food Is PNMLPlace _
             AndAlso CType(food, PNMLPlace).IsStore <> CType(eater, PNMLPlace).IsStore Then Return False
            If TypeOf food Is PNMLTransition _
             AndAlso CType(food, PNMLTransition).IsXor <> CType(eater, PNMLTransition).IsXor Then Return False
            If TypeOf food Is PNMLComment Then Return False
            If TypeOf food Is PNMLInPage Then Return False
            If TypeOf food Is PNMLPage Then Return False
            If TypeOf eater Is PNMLReferencePlace Then
                Dim eater_r As PNMLReferencePlace = eater
                If Not (TypeOf food Is PNMLRefOrPlace) Then Return False
                If TypeOf food Is PNMLReferencePlace Then
                    Dim food_r As PNMLReferencePlace = food
                    If eater_r.Ref IsNot food_r.Ref Then Return False
                    Return PNMLTransPlaceArc.CanCombineTypes(eater_r.ArcType, food_r.ArcType)
                Else
                    If eater_r.IsReferredTo Then
                        Return food.ConnectingArcsWithVirtual.IsEmpty
                    Else
                        Return food.ConnectingArcsWithVirtual.IsSingleton
                    End If
                End If
            Else
                Return True
            End If
        End Function
        '''<remarks>
        ''' assumes that the standard cPnML check has already been run.
        '''makes the eater eat the food
        '''if a new bifow arc result, make it uptodate
        '''</remarks>
        Public Shared Sub Swallow(ByVal eater As PNMLNode, ByVal food As PNMLNode)

            ' Maps each neighbour to itself and food to eater, so copying food's arcs through this
            ' bijection reconnects them to eater.
            Dim corr As PNML.Collections.PNMLNetElementBijection = _
             New PNML.Collections.PNMLNetElementBijection
            For Each arc As PNMLArc In food.ConnectingArcsWithVirtual
                corr.SetOf(arc.sourceNode, arc.sourceNode)
                corr.SetOf(arc.targetNode, arc.targetNode)
                ' p.n.s. parce que Swallow peut être appelé par un réassemblage 
                ' de noeuds détachés lors d'un CopyTo!
            Next arc
            corr.SetOf(food, eater)
            Dim sel As PNMLSelection = New PNMLSelection(eater.Container)
            ' Works on a snapshot of food's arcs. Only copies that land in eater's container are
            ' gathered for merging.
            For Each arc As PNMLArc In food.ConnectingArcsWithVirtual.Clone
                arc.CopyToUsing(arc.Container, corr)
                Dim corr_arc As PNMLArc = corr.Of(arc)
                If corr_arc.Container Is eater.Container Then sel.Add(corr_arc)
            Next arc
            ' Static, so one PNMLMergeArcs instance serves every call. It folds the copied arcs
            ' into duplicates that eater already had.
            Static mas As IPNMLModifier = New PNMLMergeArcs
            mas.Apply(sel)
            ' food is deleted only after all its arcs have been copied onto eater.
            food.Delete()
        End Sub

        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            'eviter de trop manger (seulement les bietages artificiels, typiquement)
            'eater = node est dans sel; on cherche un food parmi tout le net et ailleurs (hole pour merger avec **self**)
            For Each food As PNMLNode In sel.Net.ContentAsSelection.Except(sel).Nodes
                For Each eater As PNMLNode In sel.Nodes
                    Dim rect As Rectangle = food.Bounds
                    If rect.IntersectsWith(eater.Bounds) AndAlso CanSwallow(food, eater) Then Return True
                Next eater
            Next food
            Return False
        End Function
        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            'eviter de trop manger (seulement les bietages artificiels, typiquement)
            'eater = node est dans sel; on cherche un food parmi tout le net et ailleurs (hole pour merger avec **self**)
            For Each food As PNMLNode In sel.Net.ContentAsSelection.Except(sel).Nodes
                For Each eater As PNMLNode In sel.Nodes
                    Dim rect As Rectangle = food.Bounds
                    If rect.IntersectsWith(eater.Bounds) AndAlso CanSwallow(food, eater) Then
                        ' on va merger; ajouter a sel les noeuds et arcs connectés au mangé
                        Dim removables As New PNML.Collections.PNMLNodes
                        ' Records the other ends of the absorbed node's selected arcs, so the arcs
                        ' that reach them from the surviving node can be selected afterwards.
                        For Each arc As PNMLArc In eater.ConnectingArcsWithVirtual
                            If sel.Contains(arc) Then
                                removables.Add(arc.sourceNode)
                                removables.Add(arc.targetNode)
                            End If
                        Next arc
                        removables.Remove(eater)
                        ' The absorbed node leaves the selection before it is deleted, and the
                        ' surviving node takes its place.
                        sel.Remove(eater)
                        Swallow(food, eater)
                        sel.Add(food)
                        For Each arc As PNMLArc In food.ConnectingArcsWithVirtual
                            If removables.Contains(arc.sourceNode) OrElse removables.Contains(arc.targetNode) Then
                                sel.Add(arc)
                            End If
                        Next arc
                    End If
                Next eater
            Next food
        End Sub
    End Class

    '''<summary>Sélectionner tout le net</summary>
    Public Class PNMLSelectAll
        Inherits PNMLModifier

        '''<summary>constructeur</summary>
        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            ' Applies when the net holds any element that is not yet selected.
            Return Not sel.Net.ContentAsSelection.Except(sel).IsEmpty
        End Function
        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            sel.AddRange(sel.Net.ContentAsSelection)
        End Sub

    End Class

    '''<summary>ajoute à la sélection les arcs situés entre 2 noeuds qui y sont</summary>
    Public Class PNMLAddArcsBetween
        Inherits PNMLModifier

        '''<summary>constructeur</summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' True when some arc joins two different selected nodes but is not selected itself.
        ''' Self-loops are skipped by the node Is node2 test. If no such arc exists, the function
        ''' ends and returns its default, False.
        ''' </summary>
        Protected Overrides Function applies(ByVal sel As IPNMLSelectionRO) As Boolean
            For Each node As PNMLNode In sel.Nodes
                For Each arc As PNMLArc In node.ConnectingArcs
                    For Each node2 As PNMLNode In New PNMLNode() {arc.sourceNode, arc.targetNode}
                        If Not node Is node2 _
                         AndAlso sel.Contains(node2) AndAlso Not sel.Contains(arc) Then Return True
                    Next node2
                Next arc
            Next
        End Function
        Protected Overrides Sub apply(ByVal sel As IPNMLSelection)
            For Each node As PNMLNode In sel.Nodes
                For Each arc As PNMLArc In node.ConnectingArcs
                    For Each node2 As PNMLNode In New PNMLNode() {arc.sourceNode, arc.targetNode}
                        ' Adds every arc whose other end is also selected, whether or not it is
                        ' already in sel.
                        If Not node Is node2 _
                         AndAlso sel.Contains(node2) Then sel.Add(arc)
                    Next node2
                Next arc
            Next
        End Sub
    End Class

End Namespace
