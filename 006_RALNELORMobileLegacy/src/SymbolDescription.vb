Imports RALNELOR.Mobile.Interfaces

''' <summary>
''' Base type for SymbolSnapshot. There is no Equals override, so instances compare by reference.
''' </summary>
Public Class SymbolDescription
    Implements ISymbol

    Public Property Description As String Implements ISymbol.Description
    Public Property ID As Integer Implements ISymbol.ID
    Public Property Sym As String Implements ISymbol.Sym 'This should be the primary key, because it is unique (except for some alternate sources
End Class
