' Extends SymbolDescription with the market and position values that ISymbolSnapshot requires, so
' one object carries Sym, Description and ID together with its numbers.
Imports RALNELOR.Mobile.Interfaces

Public Class SymbolSnapshot
    Inherits SymbolDescription
    Implements ISymbolSnapshot

    ''' <summary>
    ''' Volume is kept as a string, while the other values here are numeric.
    ''' </summary>
    Public Property Volume As String Implements ISymbolSnapshot.Volume
    Public Property NetChange As Double Implements ISymbolSnapshot.NetChange
    Public Property PercentChange As Double Implements ISymbolSnapshot.PercentChange
    Public Property Price As Double Implements ISymbolSnapshot.Price
    Public Property Entry As Decimal Implements ISymbolSnapshot.Entry
    Public Property Shares As Decimal Implements ISymbolSnapshot.Shares
    Public Property AccountID As Decimal Implements ISymbolSnapshot.AccountID    
End Class
