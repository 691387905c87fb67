''' <summary>
''' Holds one quote: Sym and Name as strings, Vol as Integer, and Net, Perc and Pr as Single.
''' </summary>
Public Class SymbolQuote
    'Name,Symbol,Volume,Net,Percent,Price
    Public Property Sym As String
    Public Property Vol As Integer
    Public Property Net As Single
    Public Property Perc As Single
    Public Property Pr As Single
    Public Property Name As String
End Class
