Imports System.Diagnostics.Debug
Imports PNMLModifiers.Collections
Imports PNMLUtilities

Namespace PNMLModifiers
  Namespace Collections
#Region " PNML collection definitions "
#Region " Interfaces "

#End Region

#End Region


#Region " PNML collection definitions "
#Region " Enumerators "

#End Region

#Region " Collections "

#End Region
    ' Geometric types
#End Region

  End Namespace
End Namespace
