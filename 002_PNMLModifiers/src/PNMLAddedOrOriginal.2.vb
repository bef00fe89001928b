' Runs a modifier on a copy and keeps only the elements it added, falling back to the original
' selection when nothing was added.
Option strict on
Imports PNMLUtilities
Imports PNML
Imports PNML.extensions
Imports PNML.Collections
Imports PNMLProperties

Namespace PNMLModifiers
Public Class PNMLAddedOrOriginal : Inherits PNMLModifier
    Sub New(ByVal m As IPNMLModifier)
        modifier = m
    End Sub
    Private modifier As IPNMLModifier

    Protected Overloads Overrides ReadOnly Property applies(ByVal sel As IPNMLSelectionRO) As Boolean
        Get
            Return modifier.applies(sel)
        End Get
    End Property

    ''' <summary>
    ''' Example: sel {a,b} and the inner modifier yields {a,c}, so tmpSel becomes {c} and replaces
    ''' sel; if it yields {a}, tmpSel is empty and sel stays {a,b}.
    ''' </summary>
    Protected Overloads Overrides Sub apply(ByVal sel As IPNMLSelection)
        Dim tmpSel As IPNMLSelection = sel.Clone
        modifier.apply(tmpSel)
        For Each elem In sel
            tmpSel.Remove(elem)
        Next
        If Not tmpSel.IsEmpty Then
            sel.Clear()
            sel.AddRange(tmpSel)
        End If
    End Sub
End Class 'PNMLAddedOrOriginal
End Namespace
