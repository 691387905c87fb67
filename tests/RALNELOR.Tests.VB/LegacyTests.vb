' Part 006: the list repository over a list service the test hands in, list sort rules, the
' sign-in state, and the settings that point the services at a server.
Public Class LegacyTests

    ''' <summary>
    ''' Derives every field from the id. Row(2, 20) gives Sym "S2", nme "N2" and Pr 20, which the
    ''' load assertions check.
    ''' </summary>
    Private Shared Function Row(id As Integer, price As Double) As Mobile.Legacy.SymbolDataJsonReturn
        Return New Mobile.Legacy.SymbolDataJsonReturn With {.i = id, .Sym = "S" & id, .nme = "N" & id, .Pr = price, .vol = "100"}
    End Function

    ' Three rows in all, two a page; SymbolData answers the ids asked for at price 99.
    Private Class Lists
        Implements Mobile.Legacy.IListService
        ''' <summary>
        ''' Stores a clone of each request so that later changes the repository makes to the same
        ''' ListData cannot alter what was recorded.
        ''' </summary>
        Public Asked As New List(Of Mobile.Legacy.ListData)

        Public Function ListDataAsync(ld As Mobile.Legacy.ListData, noNetwork As Action, filter As String) As Task(Of Mobile.Legacy.JSONServiceResponse(Of List(Of Mobile.Legacy.SymbolDataJsonReturn))) Implements Mobile.Legacy.IListService.ListDataAsync
            Asked.Add(ld.Clone)
            ' Page 1 skips 0 and takes ids 1 and 2, page 2 skips 2 and takes id 3, and page 3 gets
            ' nothing. Each price is ten times its id.
            Dim rows = Enumerable.Range(1, 3).Skip((ld.page - 1) * 2).Take(2).Select(Function(i) Row(i, i * 10)).ToList
            ' RowCount gives the total of 3 across pages, and asOf is the value the list reports
            ' as AsOfDate.
            Return Task.FromResult(New Mobile.Legacy.JSONServiceResponse(Of List(Of Mobile.Legacy.SymbolDataJsonReturn)) With {.data = rows, .RowCount = 3, .asOf = "10:00"})
        End Function
        Public Function SymbolDataAsync(symbols As List(Of Integer), noNetwork As Action) As Task(Of Mobile.Legacy.JSONServiceResponse(Of List(Of Mobile.Legacy.SymbolDataJsonReturn))) Implements Mobile.Legacy.IListService.SymbolDataAsync
            ' Every requested id comes back at price 99, which sets refreshed rows apart from
            ' loaded rows whose price is id times 10.
            Return Task.FromResult(New Mobile.Legacy.JSONServiceResponse(Of List(Of Mobile.Legacy.SymbolDataJsonReturn)) With {.data = symbols.Select(Function(i) Row(i, 99)).ToList})
        End Function

        ''' <summary>
        ''' Left as Nothing; the repository test never reads it.
        ''' </summary>
        Public ReadOnly Property UserWatchLists As List(Of Mobile.Legacy.NameIDPair) Implements Mobile.Legacy.IListService.UserWatchLists
        Public Function SystemLists() As Task(Of IEnumerable(Of Mobile.Massive.WatchList)) Implements Mobile.Legacy.IListService.SystemLists
            ' The unused members throw, so the test fails if the repository calls anything other
            ' than ListDataAsync or SymbolDataAsync.
            Throw New NotSupportedException
        End Function
        ''' <summary>
        ''' One method implements two interface members because their signatures match.
        ''' </summary>
        Public Function AddSymbolToWL(w As String, s As String, n As Action) As Task(Of Mobile.Legacy.JSONServiceResponse(Of Boolean)) Implements Mobile.Legacy.IListService.AddSymbolToWL, Mobile.Legacy.IListService.RemoveSymbolFromWL
            Throw New NotSupportedException
        End Function
        Public Function UserWatchListsAsync(n As Action) As Task(Of List(Of Mobile.Legacy.NameIDPair)) Implements Mobile.Legacy.IListService.UserWatchListsAsync, Mobile.Legacy.IListService.EasyScansAsync
            Throw New NotSupportedException
        End Function
        Public Function SystemListsAsync(id As String, n As Action) As Task(Of List(Of Mobile.Legacy.NameIDPair)) Implements Mobile.Legacy.IListService.SystemListsAsync
            Throw New NotSupportedException
        End Function
        Public Function SymbolQuote(id As Integer, n As Action) As Task(Of Mobile.Legacy.JSONServiceResponse(Of Mobile.Legacy.SymbolQuote)) Implements Mobile.Legacy.IListService.SymbolQuote
            Throw New NotSupportedException
        End Function
        Public Function EasyScanDataAsync(ld As Mobile.Legacy.ListData, n As Action) As Task(Of Mobile.Legacy.JSONServiceResponse(Of List(Of Mobile.Legacy.SymbolDataJsonReturn))) Implements Mobile.Legacy.IListService.EasyScanDataAsync, Mobile.Legacy.IListService.MarketIndexes
            Throw New NotSupportedException
        End Function
        Public Function Portfolio(a As Integer, s As String, asc As Boolean) As Task(Of IEnumerable(Of Mobile.Massive.Position)) Implements Mobile.Legacy.IListService.Portfolio
            Throw New NotSupportedException
        End Function
        Public Function Portfolio(a As Integer, s As List(Of Integer)) As Task(Of IEnumerable(Of Mobile.Massive.Position)) Implements Mobile.Legacy.IListService.Portfolio
            Throw New NotSupportedException
        End Function
        Public Function PortfolioPnl(a As Integer, s As String, asc As Boolean) As Task(Of Mobile.Massive.PositionPNL) Implements Mobile.Legacy.IListService.PortfolioPnl
            Throw New NotSupportedException
        End Function
        Public Function PortfolioPnl(a As Integer, s As List(Of Integer)) As Task(Of Mobile.Massive.PositionPNL) Implements Mobile.Legacy.IListService.PortfolioPnl
            Throw New NotSupportedException
        End Function
    End Class

    <Fact>
    Public Async Function ListRepository_pages_refreshes_and_reloads() As Task
        Dim svc As New Lists
        Dim repo As New Mobile.Legacy.Repository.ListRepository(svc)

        ' The first load should request page 1 with the default sort, percent descending, and with
        ' mode "List" taken from the list type.
        Dim list = Await repo.Load("L1", "Mine", Mobile.Interfaces.ISymbolList.ListTypeEnum.List)
        Assert.Equal({"L1", "1", "percent", "desc", "List"}, {svc.Asked(0).ListID, CStr(svc.Asked(0).page), svc.Asked(0).sort, svc.Asked(0).dir, svc.Asked(0).mode})
        ' Count is expected to equal the service's RowCount of 3, and VirtualCount the two rows
        ' that page 1 returned.
        Assert.Equal({3, 2}, {list.Count, list.VirtualCount})
        ' SymbolData(1) is the second row, id 2, so Row gives it N2 and S2.
        Assert.Equal({"10:00", "N2", "S2"}, {list.AsOfDate, list.SymbolData(1).Description, list.SymbolData(1).Sym})

        list = Await repo.LoadMore(list)
        ' The second request is for page 2, which adds id 3 after ids 1 and 2.
        Assert.Equal(2, svc.Asked(1).page)
        Assert.Equal({1, 2, 3}, list.SymbolData.Select(Function(s) s.ID))
        ' All three rows are loaded, so a further LoadMore must return the same list without
        ' making a request. A page 3 request would have taken Asked(2), which the reload check
        ' below reads.
        Assert.Same(list, Await repo.LoadMore(list))

        list = Await repo.RefreshSymbols(list, 1, 3, Nothing)
        ' The range refreshes the second and third rows to 99 and leaves the first at its loaded
        ' price of 10.
        Assert.Equal({10.0, 99.0, 99.0}, list.SymbolData.Select(Function(s) s.Price))

        list.SortBy(Mobile.Legacy.SortColumns.Symbols, Mobile.Interfaces.ISymbolList.SortEnum.Asc)
        list = Await repo.ReLoad(list, Nothing)
        ' Sorting by Symbols ascending should make the reload request page 1 again with sort "sym"
        ' and dir "asc".
        Assert.Equal({"1", "sym", "asc"}, {CStr(svc.Asked(2).page), svc.Asked(2).sort, svc.Asked(2).dir})
        ' The reload replaces the rows with page 1 only, so id 3 drops out.
        Assert.Equal({1, 2}, list.SymbolData.Select(Function(s) s.ID))
        ' A reload after LoadMore brings back every page loaded.
        list = Await repo.ReLoad(Await repo.LoadMore(list), Nothing)
        Assert.Equal({1, 2, 3}, list.SymbolData.Select(Function(s) s.ID))
    End Function

    <Fact>
    Public Sub ListData_sort_rules()
        Dim ld As New Mobile.Legacy.ListData
        ' The first choice of price sorts ascending, choosing price again flips to descending, and
        ' switching to percent starts descending.
        ld.SetSortBy("price")
        Assert.Equal("asc", ld.dir)
        ld.SetSortBy("price")
        Assert.Equal("desc", ld.dir)
        ld.SetSortBy("percent")
        Assert.Equal({"percent", "desc"}, {ld.sort, ld.dir})
    End Sub

    ' Slip: the callers name the symbol column "sym", and the rules named it "symbol".
    <Fact>
    Public Sub ListData_sorts_sym_ascending_first()
        Dim ld As New Mobile.Legacy.ListData
        ' Like price, sym sorts ascending on its first selection, unlike percent.
        ld.SetSortBy("sym")
        Assert.Equal("asc", ld.dir)
    End Sub

    <Fact>
    Public Sub UserAuth_Authenticated_and_RequireReAuth()
        ' UserAuth.Current is shared state, so it is saved here and restored in Finally for the
        ' other tests.
        Dim saved = Mobile.Legacy.UserAuth.Current
        Try
            ' A sign-in 4 days old still counts as authenticated, while one 5 days old requires
            ' re-authentication, so the cutoff falls between 4 and 5 days.
            Mobile.Legacy.UserAuth.SetAuth(5, 6, "tok", "dt", False, DateTime.Now.AddDays(-4))
            Assert.True(Mobile.Legacy.UserAuth.Current.Authenticated)
            Mobile.Legacy.UserAuth.SetAuth(5, 6, "tok", "dt", False, DateTime.Now.AddDays(-5))
            Assert.True(Mobile.Legacy.UserAuth.Current.RequireReAuth)
            Assert.False(Mobile.Legacy.UserAuth.Current.Authenticated)
            ' An empty token fails authentication even for a sign-in made just now.
            Mobile.Legacy.UserAuth.SetAuth(5, 6, "", "dt", False, DateTime.Now)
            Assert.False(Mobile.Legacy.UserAuth.Current.Authenticated)
        Finally
            Mobile.Legacy.UserAuth.Current = saved
        End Try
    End Sub

    Private Shared Sub WithSettings(url As String, host As String, port As String, body As Action)
        Dim names = {"RALNELOR_APP_URL", "RALNELOR_SOCKET_HOST", "RALNELOR_SOCKET_PORT"}
        ' Unset variables are saved as Nothing. Setting Nothing back removes the variable, so the
        ' process environment ends as it began.
        Dim saved = names.Select(Function(n) Environment.GetEnvironmentVariable(n)).ToArray
        Try
            ' These are process-wide variables, visible to every test in the process while body
            ' runs.
            Environment.SetEnvironmentVariable(names(0), url)
            Environment.SetEnvironmentVariable(names(1), host)
            Environment.SetEnvironmentVariable(names(2), port)
            body()
        Finally
            For i = 0 To 2
                Environment.SetEnvironmentVariable(names(i), saved(i))
            Next
        End Try
    End Sub

    <Fact>
    Public Sub AppState_settings_point_the_services_at_this_machine()
        WithSettings("http://127.0.0.1:5080/", "127.0.0.1", "5090",
            Sub()
                Dim st As New Mobile.Legacy.AppState
                ' LoginURL and ImageURL both take the app URL, SocketIP takes the host, and
                ' SocketPort is parsed from "5090".
                Assert.Equal({"http://127.0.0.1:5080/", "http://127.0.0.1:5080/", "127.0.0.1", "5090"}, {st.LoginURL, st.ImageURL, st.SocketIP, st.SocketPort.ToString})
                Dim url = New Mobile.Legacy.SymbolSearchService().GetSearchURL("a b&c")
                ' The search text "a b&c" is encoded as "a+b%26c". The noCache value varies, so
                ' only the prefix is compared.
                Assert.StartsWith("http://127.0.0.1:5080/mobservice.ashx?service=SYMSEARCHWITHDATA&s=a+b%26c&noCache=", url)
                Assert.Contains("&cid=", url)
            End Sub)
        ' With all three variables unset, AppState should fall back to an https base URL and
        ' socket port 4502.
        WithSettings(Nothing, Nothing, Nothing,
            Sub()
                Dim st As New Mobile.Legacy.AppState
                Assert.StartsWith("https://", st.BaseURL)
                Assert.Equal(4502, st.SocketPort)
            End Sub)
    End Sub

    ''' <summary>
    ''' Serves as both the app info and its own device info: Device returns Me.
    ''' </summary>
    Private Class App
        Implements Mobile.Legacy.IAppInfo, Mobile.Legacy.IDeviceInfo
        Public ReadOnly Property AppID As String = "app" Implements Mobile.Legacy.IAppInfo.AppID
        Public ReadOnly Property ClientVersion As String = "1" Implements Mobile.Legacy.IAppInfo.ClientVersion
        Public ReadOnly Property Device As Mobile.Legacy.IDeviceInfo Implements Mobile.Legacy.IAppInfo.Device
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property DeviceID As String = "d" Implements Mobile.Legacy.IDeviceInfo.DeviceID
        Public ReadOnly Property Model As String = "m" Implements Mobile.Legacy.IDeviceInfo.Model
        Public ReadOnly Property Version As String = "v" Implements Mobile.Legacy.IDeviceInfo.Version
        ''' <summary>
        ''' Platform stays at the enum's default value.
        ''' </summary>
        Public ReadOnly Property Platform As Mobile.Legacy.IDeviceInfo.PlatformEnum Implements Mobile.Legacy.IDeviceInfo.Platform
    End Class

    ' Slip: EmailExists and ForgotPassword dropped the app info from the URL they GET.
    <Fact>
    Public Async Function EmailExists_and_ForgotPassword_send_the_app_info() As Task
        ' Port 0 lets the OS choose a free port. After Stop, nothing listens there, so the calls
        ' below reach no server and only their logged URLs are checked.
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim root = "http://127.0.0.1:" & CType(free.LocalEndpoint, Net.IPEndPoint).Port & "/"
        free.Stop()
        Dim users As Mobile.Legacy.UserService = Nothing
        ' The service is built inside WithSettings, yet the assertions expect root after the
        ' variables are restored, so the service must take its URL when it is constructed.
        WithSettings(root, Nothing, Nothing, Sub() users = New Mobile.Legacy.UserService)

        Await users.EmailExists("x@t.q", New App)
        Await users.ForgotPassword("y@t.q", New App)
        ' MemoryAppLog.Instance is shared with other code, so the lines are searched with Contains
        ' instead of being indexed.
        Dim lines = Mobile.Legacy.MemoryAppLog.Instance.Lines.ToList
        ' The @ in the email is encoded as %40, and appID and clientV come from App's "app" and
        ' "1".
        Assert.Contains(lines, Function(l) l.Contains(root & "MobileApi/EmailExists?email=x%40t.q&appID=app&clientV=1"))
        Assert.Contains(lines, Function(l) l.Contains(root & "MobileApi/ForgotPassword?email=y%40t.q&appID=app&clientV=1"))
    End Function

End Class
