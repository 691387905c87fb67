''' <summary>
''' Holds one symbol's values: Sym, nme and vol as strings, Net, Perc and Pr as Double, i and
''' AccountID as Integer, and Shares and Entry as Decimal.
''' </summary>
Public Class SymbolDataJsonReturn
    Public Property Sym As String
    Public Property nme As String
    Public Property vol As String
    Public Property Net As Double
    Public Property Perc As Double
    Public Property Pr As Double
    Public Property i As Integer
    Public Property Shares As Decimal
    Public Property Entry As Decimal
    Public Property AccountID As Integer
End Class
