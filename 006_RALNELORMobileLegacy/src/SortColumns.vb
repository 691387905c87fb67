''' <summary>
''' The columns a SymbolList sorts by; PercentChange is its default column 2.
''' </summary>
Public Enum SortColumns As Integer

    Symbols = 0
    LastPrice = 1
    PercentChange = 2

End Enum
