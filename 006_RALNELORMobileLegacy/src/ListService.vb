''' <summary>
''' Lists, quotes and positions from the web service, fetched as UserService fetches: offline,
''' noNetwork is called and an empty result comes back; else a JSON GET carrying the user's auth.
''' The paths are listed in the README.
''' </summary>
Public Class ListService
    Inherits ServiceBase

    Implements IListService

    ''' <summary>
    ''' This shared log receives every GET URL and every caught exception, ahead of the request or
    ''' after it fails.
    ''' </summary>
    Private log As IAppLog = MemoryAppLog.Instance

    Function isNetworkReachable() As Boolean
        ' Each GetResponse and GetResult call checks this before building any URL.
        Return Plugin.Connectivity.CrossConnectivity.Current.IsConnected
    End Function

    ''' <summary>
    ''' GETs mobservice.ashx?service=path; offline or failing, the reply holds empty (and err on a
    ''' failure).
    ''' </summary>
    Private Async Function GetResponse(Of T)(path As String, noNetwork As Action, empty As T) As Task(Of JSONServiceResponse(Of T))
        Try
            ' The check sits inside the Try, so an exception from the connectivity plugin also
            ' ends in the Catch and returns empty with err set.
            If Me.isNetworkReachable = False Then
                ' noNetwork may be Nothing. When it is given, it runs synchronously before the
                ' offline reply returns.
                If noNetwork IsNot Nothing Then noNetwork.Invoke()
                ' The offline reply carries the caller's empty value and sets no err.
                Return New JSONServiceResponse(Of T) With {.data = empty}
            End If

            Dim url As String = getURL(path, True)
            log.Log("GET {0}", url)
            ' The deserialized reply comes back unchanged. If its data is Nothing, the callers
            ' Lists and SystemLists put an empty list in its place.
            Return Await HTTPGet.GetAsync(Of JSONServiceResponse(Of T))(url)

        Catch ex As Exception
            log.Log("Exception {0}", ex.ToString)
            ' The reply carries the same empty object the caller passed, plus the exception
            ' message. Each caller builds a new empty list, so no two replies share one.
            Return New JSONServiceResponse(Of T) With {.data = empty, .err = ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' GETs MobileApi/path and unwraps its ServiceResult; offline or failing, empty.
    ''' </summary>
    Private Async Function GetResult(Of T)(path As String, empty As T) As Task(Of T)
        Try
            ' Unlike GetResponse, this takes no noNetwork callback. Offline, a failure and an
            ' empty payload all return empty, so a caller cannot tell them apart.
            If Me.isNetworkReachable = False Then Return empty

            Dim url As String = getApiUrl(path, True)
            log.Log("GET {0}", url)
            Dim result = Await HTTPGet.GetAsync(Of ServiceResult(Of T))(url)
            ' A Nothing result, success False or a Nothing payload all lead to empty.
            If result IsNot Nothing AndAlso result.success AndAlso result.payload IsNot Nothing Then
                Return result.payload
            End If
            Return empty

        Catch ex As Exception
            log.Log("Exception {0}", ex.ToString)
            Return empty
        End Try
    End Function

    Private Sub AppendPage(ub As URLBuilder, ld As ListData)
        ' Appends pg, sort and dir, in that order, after whatever the builder already holds.
        ub.Append("pg", ld.page)
        ub.Append("sort", ld.sort)
        ub.Append("dir", ld.dir)
    End Sub

    Private Async Function Lists(path As String, noNetwork As Action) As Task(Of List(Of NameIDPair))
        Dim response = Await GetResponse(path, noNetwork, New List(Of NameIDPair))
        ' Both the offline path and a reply whose data is Nothing end here as an empty list, never
        ' Nothing.
        Return If(response.data, New List(Of NameIDPair))
    End Function

    Public Async Function SystemLists() As Task(Of IEnumerable(Of WatchList)) Implements IListService.SystemLists
        Dim response = Await GetResponse("SYSTEMWATCHLISTS", Nothing, New List(Of WatchList))
        Return If(response.data, New List(Of WatchList))
    End Function

    Public ReadOnly Property UserWatchLists As List(Of NameIDPair) Implements IListService.UserWatchLists
        Get
            ' Blocks the caller until the fetch completes. Task.Run runs the fetch on the thread
            ' pool, so its awaits do not need the blocked caller's context to resume.
            Return Task.Run(Function() UserWatchListsAsync(Nothing)).Result
        End Get
    End Property

    Public Function UserWatchListsAsync(noNetwork As Action) As Task(Of List(Of NameIDPair)) Implements IListService.UserWatchListsAsync
        Return Lists("USERWATCHLISTS", noNetwork)
    End Function

    Public Function SystemListsAsync(listID As String, noNetwork As Action) As Task(Of List(Of NameIDPair)) Implements IListService.SystemListsAsync
        Dim ub As New URLBuilder
        ub.Append("id", listID)
        ' The builder's output is appended directly to the service name, so the id travels inside
        ' the path that GetResponse requests.
        Return Lists("SYSTEMLISTS" & ub.getURL, noNetwork)
    End Function

    Public Function EasyScansAsync(noNetwork As Action) As Task(Of List(Of NameIDPair)) Implements IListService.EasyScansAsync
        Return Lists("EASYSCANS", noNetwork)
    End Function

    Public Function AddSymbolToWL(WatchListID As String, SymbolID As String, noNetwork As Action) As Task(Of JSONServiceResponse(Of Boolean)) Implements IListService.AddSymbolToWL
        Dim ub As New URLBuilder
        ub.Append("wl", WatchListID)
        ub.Append("sym", SymbolID)
        ' Passes False as the empty value, so when offline or on failure the reply's data reads
        ' False.
        Return GetResponse("ADDSYMBOLTOWL" & ub.getURL, noNetwork, False)
    End Function

    Public Function RemoveSymbolFromWL(WatchListID As String, SymbolID As String, noNetwork As Action) As Task(Of JSONServiceResponse(Of Boolean)) Implements IListService.RemoveSymbolFromWL
        Dim ub As New URLBuilder
        ub.Append("wl", WatchListID)
        ub.Append("sym", SymbolID)
        Return GetResponse("REMOVESYMBOLFROMWL" & ub.getURL, noNetwork, False)
    End Function

    Public Function ListDataAsync(ld As ListData, noNetwork As Action, filter As String) As Task(Of JSONServiceResponse(Of List(Of SymbolDataJsonReturn))) Implements IListService.ListDataAsync
        Dim ub As New URLBuilder
        ub.Append("id", ld.ListID)
        AppendPage(ub, ld)
        ub.Append("mode", ld.mode)
        ' The filter is left out when it is Nothing or empty.
        If Not String.IsNullOrEmpty(filter) Then ub.Append("filter", filter)
        ' The query carries id, pg, sort, dir and mode, in that order.
        Return GetResponse("LISTDATA" & ub.getURL, noNetwork, New List(Of SymbolDataJsonReturn))
    End Function

    Public Function EasyScanDataAsync(ld As ListData, noNetwork As Action) As Task(Of JSONServiceResponse(Of List(Of SymbolDataJsonReturn))) Implements IListService.EasyScanDataAsync
        Dim ub As New URLBuilder
        ub.Append("id", ld.ListID)
        AppendPage(ub, ld)
        Return GetResponse("EASYSCANDATA" & ub.getURL, noNetwork, New List(Of SymbolDataJsonReturn))
    End Function

    Public Function MarketIndexes(ld As ListData, noNetwork As Action) As Task(Of JSONServiceResponse(Of List(Of SymbolDataJsonReturn))) Implements IListService.MarketIndexes
        Dim ub As New URLBuilder
        AppendPage(ub, ld)
        ' Market indexes take only the paging parameters, with no list id.
        Return GetResponse("MARKETINDEXES" & ub.getURL, noNetwork, New List(Of SymbolDataJsonReturn))
    End Function

    Public Function SymbolQuote(id As Integer, noNetwork As Action) As Task(Of JSONServiceResponse(Of SymbolQuote)) Implements IListService.SymbolQuote
        Dim ub As New URLBuilder
        ub.Append("id", id)
        ' The empty value is Nothing, so when offline or on failure data is Nothing and callers
        ' must check it before use.
        Return GetResponse(Of SymbolQuote)("SYMBOLQUOTE" & ub.getURL, noNetwork, Nothing)
    End Function

    Public Function SymbolDataAsync(symbols As List(Of Integer), noNetwork As Action) As Task(Of JSONServiceResponse(Of List(Of SymbolDataJsonReturn))) Implements IListService.SymbolDataAsync
        Dim ub As New URLBuilder
        ' The ids are joined with commas: {3, 5, 8} becomes "3,5,8", and an empty list gives an
        ' empty value.
        ub.Append("ids", String.Join(",", symbols))
        Return GetResponse("SYMBOLDATA" & ub.getURL, noNetwork, New List(Of SymbolDataJsonReturn))
    End Function

    ''' <summary>
    ''' "?account=ID" and then sort=KEY&amp;asc=True, or ids=1,2 for the given symbols only.
    ''' </summary>
    Private Function AccountParams(accountID As Integer, sortBy As String, asc As Boolean, symbols As List(Of Integer)) As String
        Dim ub As New URLBuilder(True)
        ub.Append("account", accountID)
        ' Only a Nothing symbols list selects sorting. An empty but non-Nothing list sends an
        ' empty ids value, and sortBy and asc are then ignored.
        If symbols Is Nothing Then
            ub.Append("sort", sortBy)
            ' Boolean.ToString gives "True" or "False".
            ub.Append("asc", asc.ToString)
        Else
            ub.Append("ids", String.Join(",", symbols))
        End If
        Return ub.getURL
    End Function

    Public Function Portfolio(accountID As Integer, sortBy As String, asc As Boolean) As Task(Of IEnumerable(Of Position)) Implements IListService.Portfolio
        ' Offline or on failure this returns a new empty list, never Nothing.
        Return GetResult(Of IEnumerable(Of Position))("Portfolio" & AccountParams(accountID, sortBy, asc, Nothing), New List(Of Position))
    End Function

    Public Function Portfolio(accountID As Integer, symbols As List(Of Integer)) As Task(Of IEnumerable(Of Position)) Implements IListService.Portfolio
        ' Passes Nothing and False for sort only as fillers. A caller that passes Nothing for
        ' symbols still reaches the sort branch, with no sort key.
        Return GetResult(Of IEnumerable(Of Position))("Portfolio" & AccountParams(accountID, Nothing, False, symbols), New List(Of Position))
    End Function

    Public Function PortfolioPnl(accountID As Integer, sortBy As String, asc As Boolean) As Task(Of PositionPNL) Implements IListService.PortfolioPnl
        ' The empty value is Nothing, so when offline or on failure the task's result is Nothing,
        ' not a zeroed PositionPNL.
        Return GetResult(Of PositionPNL)("PortfolioPnl" & AccountParams(accountID, sortBy, asc, Nothing), Nothing)
    End Function

    Public Function PortfolioPnl(accountID As Integer, symbols As List(Of Integer)) As Task(Of PositionPNL) Implements IListService.PortfolioPnl
        Return GetResult(Of PositionPNL)("PortfolioPnl" & AccountParams(accountID, Nothing, False, symbols), Nothing)
    End Function

End Class
