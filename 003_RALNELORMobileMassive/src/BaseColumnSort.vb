''' <summary>
''' Keeps one sort choice, a column name and a direction, and turns it into a key such as
''' "shares_desc" through CurrSortKey. OrdersColumnSort adds nothing to it. PortfolioColumnSort
''' looks that key up in a shared table, filled once by the shared constructor, to find the next
''' sort. Repeated picks of the same column group therefore cycle through its columns and
''' directions. nextSortCol checks whether the current column belongs to the picked group. If it
''' does, it advances through the table; otherwise it starts the group at its first column,
''' descending, and it never changes the current object.
''' </summary>
Public Class BaseColumnSort


    Public Property column As String
    Public dir As Interfaces.ISymbolList.SortEnum

    Sub New(col As String, direction As Interfaces.ISymbolList.SortEnum)
        Me.column = col
        dir = direction
    End Sub

    ''' <summary>
    ''' Any direction other than Asc is written as "desc"; for example column "last" with Desc gives
    ''' "last_desc", the form the nextState keys use.
    ''' </summary>
    Public ReadOnly Property CurrSortKey As String
        Get
            Return column & "_" & If(dir = Interfaces.ISymbolList.SortEnum.Asc, "asc", "desc")
        End Get
    End Property

End Class

Public Class OrdersColumnSort
    Inherits BaseColumnSort

    Public Sub New(col As String, dir As Interfaces.ISymbolList.SortEnum)
        MyBase.New(col, dir)
    End Sub

End Class

Public Class PortfolioColumnSort
    Inherits BaseColumnSort

    ''' <summary>
    ''' Maps a current sort key to the sort that follows it. Paired columns form four-step cycles,
    ''' such as shares_desc, shares_asc, value_desc, value_asc and back to shares_desc, and likewise
    ''' for last/pctchange and unreal/unrealpct, while daypl only flips between its two directions.
    ''' </summary>
    Public Shared nextState As Dictionary(Of String, PortfolioColumnSort)
    Shared Sub New()
        nextState = New Dictionary(Of String, PortfolioColumnSort)
        nextState.Add("shares_desc", New PortfolioColumnSort("shares", Interfaces.ISymbolList.SortEnum.Asc))
        nextState.Add("shares_asc", New PortfolioColumnSort("value", Interfaces.ISymbolList.SortEnum.Desc))


        nextState.Add("value_desc", New PortfolioColumnSort("value", Interfaces.ISymbolList.SortEnum.Asc))
        nextState.Add("value_asc", New PortfolioColumnSort("shares", Interfaces.ISymbolList.SortEnum.Desc))
        nextState.Add("last_desc", New PortfolioColumnSort("last", Interfaces.ISymbolList.SortEnum.Asc))
        nextState.Add("last_asc", New PortfolioColumnSort("pctchange", Interfaces.ISymbolList.SortEnum.Desc))

        nextState.Add("pctchange_desc", New PortfolioColumnSort("pctchange", Interfaces.ISymbolList.SortEnum.Asc))
        nextState.Add("pctchange_asc", New PortfolioColumnSort("last", Interfaces.ISymbolList.SortEnum.Desc))

        nextState.Add("daypl_desc", New PortfolioColumnSort("daypl", Interfaces.ISymbolList.SortEnum.Asc))
        nextState.Add("daypl_asc", New PortfolioColumnSort("daypl", Interfaces.ISymbolList.SortEnum.Desc))

        nextState.Add("unreal_desc", New PortfolioColumnSort("unreal", Interfaces.ISymbolList.SortEnum.Asc))
        nextState.Add("unreal_asc", New PortfolioColumnSort("unrealpct", Interfaces.ISymbolList.SortEnum.Desc))


        nextState.Add("unrealpct_desc", New PortfolioColumnSort("unrealpct", Interfaces.ISymbolList.SortEnum.Asc))
        nextState.Add("unrealpct_asc", New PortfolioColumnSort("unreal", Interfaces.ISymbolList.SortEnum.Desc))

    End Sub

    Public Sub New(col As String, dir As Interfaces.ISymbolList.SortEnum)
        MyBase.New(col, dir)
    End Sub

    ''' <summary>
    ''' Groups a column for nextSortCol: shares, entry and value are position, last and pctchange
    ''' are price, unreal and unrealpct are change, and any other column, including an empty or
    ''' Nothing one, falls to symbol.
    ''' </summary>
    Public ReadOnly Property sortCategory As String
        Get
            Select Case column
                Case "shares", "entry", "value"
                    Return "position"
                Case "last", "pctchange"
                    Return "price"
                Case "unreal", "unrealpct"
                    Return "change"
                Case Else
                    Return "symbol"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The parameter is the group being picked and hides the property of the same name. Example:
    ''' with the current sort last_desc, group "position" gives value descending; with value_asc,
    ''' the same group gives shares descending from the table.
    ''' </summary>
    Public Function nextSortCol(sortCategory As String) As PortfolioColumnSort
        Select Case sortCategory
            Case "position"
                If column = "shares" OrElse column = "entry" OrElse column = "value" Then
                    Return PortfolioColumnSort.nextState(CurrSortKey)
                Else
                    Return New PortfolioColumnSort("value", RALNELOR.Mobile.Interfaces.ISymbolList.SortEnum.Desc)
                End If
            ' Besides the group name price, the column names pctchange and last are accepted here
            ' as well.
            Case "price", "pctchange", "last"
                If column = "last" OrElse column = "pctchange" Then
                    Return PortfolioColumnSort.nextState(CurrSortKey)
                Else
                    Return New PortfolioColumnSort("last", RALNELOR.Mobile.Interfaces.ISymbolList.SortEnum.Desc)
                End If
            Case "change"
                If column = "unreal" OrElse column = "unrealpct" Then
                    Return PortfolioColumnSort.nextState(CurrSortKey)
                Else
                    Return New PortfolioColumnSort("unreal", RALNELOR.Mobile.Interfaces.ISymbolList.SortEnum.Desc)
                End If
            Case "symbol"
                If column = "symbol" Then
                    ' Repeating symbol flips only the direction; coming from any other column
                    ' starts at descending.
                    Return New PortfolioColumnSort("symbol", If(dir = RALNELOR.Mobile.Interfaces.ISymbolList.SortEnum.Asc, RALNELOR.Mobile.Interfaces.ISymbolList.SortEnum.Desc, RALNELOR.Mobile.Interfaces.ISymbolList.SortEnum.Asc))
                Else
                    Return New PortfolioColumnSort("symbol", RALNELOR.Mobile.Interfaces.ISymbolList.SortEnum.Desc)
                End If
            Case "daypl"
                If column = "daypl" Then
                    Return New PortfolioColumnSort("daypl", If(dir = RALNELOR.Mobile.Interfaces.ISymbolList.SortEnum.Asc, RALNELOR.Mobile.Interfaces.ISymbolList.SortEnum.Desc, RALNELOR.Mobile.Interfaces.ISymbolList.SortEnum.Asc))
                Else
                    Return New PortfolioColumnSort("daypl", RALNELOR.Mobile.Interfaces.ISymbolList.SortEnum.Desc)
                End If

            ' Any group name not matched above, including an empty one, gives unrealpct
            ' descending.
            Case Else
                Return New PortfolioColumnSort("unrealpct", RALNELOR.Mobile.Interfaces.ISymbolList.SortEnum.Desc)
        End Select

    End Function

End Class
