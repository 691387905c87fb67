Imports RALNELOR.Mobile.Interfaces
Imports RALNELOR.Mobile.Legacy
Imports RALNELOR.Stubs.Server

' UserService and ListService against the server stand-in, started in the test on free loopback ports
' with the settings pointed at it and restored after.
<CollectionDefinition("ServerStandIn", DisableParallelization:=True)>
Public Class ServerStandInCollection
End Class

Public Class ServerFixture
    Implements IDisposable

    Public ReadOnly Server As StandInServer = StandInServer.Start()
    ''' <summary>
    ''' Field initializers run in declaration order, so the server exists before UseSettings is
    ''' called on it.
    ''' </summary>
    Private ReadOnly settings As IDisposable = Server.UseSettings()

    Public Sub Dispose() Implements IDisposable.Dispose
        settings.Dispose()
        Server.Dispose()
    End Sub
End Class

''' <summary>
''' Supplies a fixed device and app identity to every service call. Device returns the object
''' itself, since it implements both interfaces.
''' </summary>
Friend Class TestDevice
    Implements IDeviceInfo, IAppInfo

    Public ReadOnly Property DeviceID As String = "test-device" Implements IDeviceInfo.DeviceID
    Public ReadOnly Property Model As String = "test" Implements IDeviceInfo.Model
    Public ReadOnly Property Version As String = "1" Implements IDeviceInfo.Version
    Public ReadOnly Property Platform As IDeviceInfo.PlatformEnum = IDeviceInfo.PlatformEnum.Android Implements IDeviceInfo.Platform
    Public ReadOnly Property AppID As String = "test" Implements IAppInfo.AppID
    Public ReadOnly Property ClientVersion As String = "1.0" Implements IAppInfo.ClientVersion
    Public ReadOnly Property Device As IDeviceInfo Implements IAppInfo.Device
        Get
            Return Me
        End Get
    End Property
End Class

''' <summary>
''' Joins the collection that disables parallel runs, so these tests never overlap others that
''' change the settings or UserAuth.Current.
''' </summary>
<Collection("ServerStandIn")>
Public Class ServerWebTests
    Implements IClassFixture(Of ServerFixture)

    Private ReadOnly app As New TestDevice
    Private ReadOnly users As New UserService
    ''' <summary>
    ''' Shared across instances so that each SignedIn call gets a fresh email. Tests run one at a
    ''' time, so the increment is not raced.
    ''' </summary>
    Private Shared n As Integer

    ''' <summary>
    ''' Taking the fixture is what makes xUnit start the server; the parameter is not otherwise
    ''' used.
    ''' </summary>
    Public Sub New(fixture As ServerFixture)
    End Sub

    ''' <summary>Creates an account with a new email and signs it in (UserAuth.Current).</summary>
    Private Async Function SignedIn() As Task(Of String)
        n += 1
        Dim email = $"user{n}@example.test"
        Dim a = Await users.Create("Nick", email, "pw1", "pw1", False, app)
        ' Stores the new account's ids and tokens as UserAuth.Current, which later calls in the
        ' test read, as the ReAuthenticate test shows.
        UserAuth.SetAuth(a.cid, a.wid, a.token, a.dt, a.rt, DateTime.Now)
        Return email
    End Function

    <Fact>
    Public Async Function CreateAccountRefusesTakenEmailOrOtherVerify() As Task
        Dim email = Await SignedIn()
        Assert.True(UserAuth.Current.Authenticated)
        Assert.False(UserAuth.Current.rt)
        ' Creating again with the same email must return an error, and a mismatched verify
        ' password must give cid 0.
        Assert.NotEmpty((Await users.Create("Nick", email, "pw1", "pw1", False, app)).err)
        Assert.Equal(0, (Await users.Create("Nick", "new" & email, "pw1", "pw2", False, app)).cid)
    End Function

    <Fact>
    Public Async Function EmailExistsAnswersCidZeroWhenTaken() As Task
        Dim email = Await SignedIn()
        Dim taken = Await users.EmailExists(email, app)
        ' A taken email answers cid 0 with NeedAuthenticate, a free one answers a positive cid
        ' with Signup, and an empty one answers an error.
        Assert.Equal(0, taken.cid)
        Assert.Equal(MobileAuth.SteppedLoginState_Enum.NeedAuthenticate, taken.LoginState)
        Dim free = Await users.EmailExists("free" & email, app)
        Assert.True(free.cid > 0)
        Assert.Equal(MobileAuth.SteppedLoginState_Enum.Signup, free.LoginState)
        Assert.NotEmpty((Await users.EmailExists("", app)).err)
    End Function

    <Fact>
    Public Async Function LoginChecksThePassword() As Task
        Dim email = Await SignedIn()
        Dim ok = Await users.LoginAsync(email, "pw1", app)
        Assert.True(ok.cid > 0 AndAlso Not String.IsNullOrEmpty(ok.token) AndAlso ok.err Is Nothing)
        Dim wrong = Await users.LoginAsync(email, "nope", app)
        Assert.Equal(0, wrong.cid)
        Assert.NotEmpty(wrong.err)
    End Function

    <Fact>
    Public Async Function ReAuthenticateAcceptsOnlyAnIssuedToken() As Task
        Await SignedIn()
        Dim cid = UserAuth.Current.cid
        Assert.Equal(cid, (Await users.ReAuthenticate(app)).cid)
        ' Keeps cid and wid but swaps in a token the server never issued, so ReAuthenticate must
        ' answer cid 0.
        UserAuth.SetAuth(cid, UserAuth.Current.wid, "not-issued", "", False, DateTime.Now)
        Assert.Equal(0, (Await users.ReAuthenticate(app)).cid)
    End Function

    <Fact>
    Public Async Function ForgotPasswordAnswersOnlyAStoredEmail() As Task
        Dim email = Await SignedIn()
        Assert.True(String.IsNullOrEmpty((Await users.ForgotPassword(email, app)).err))
        Assert.NotEmpty((Await users.ForgotPassword("unknown" & email, app)).err)
    End Function

    <Fact>
    Public Async Function ChartTemplatesComeFromTheServer() As Task
        Await SignedIn()
        ' The action passed in throws whenever it is called. The test expects no error and the
        ' server's first template.
        Dim r = Await users.UserChartTemplates(Sub() Throw New Exception("offline"))
        Assert.Null(r.err)
        Assert.Equal("Price and Volume", r.data(0).n)
    End Function

    <Fact>
    Public Async Function BrokerageAccountsAreOneSimulatedAndOneLive() As Task
        Await SignedIn()
        Dim accts = (Await users.BrokerageAccounts()).ToList()
        Assert.Equal(2, accts.Count)
        ' Of the two accounts, exactly one is simulated.
        Assert.Single(accts, Function(a) a.isSimulated)
    End Function

    <Fact>
    Public Async Function WatchListAddAndRemoveASymbol() As Task
        Await SignedIn()
        Dim lists As New ListService
        ' A new account starts with one watchlist. It is empty until a symbol is added, and empty
        ' again after the symbol is removed.
        Dim wl = Assert.Single(Await lists.UserWatchListsAsync(Nothing))
        Dim ld As New ListData With {.ListID = wl.i, .mode = "WatchList"}
        Assert.Empty((Await lists.ListDataAsync(ld, Nothing, Nothing)).data)
        Assert.True((Await lists.AddSymbolToWL(wl.i, "6363", Nothing)).data)
        Assert.Equal("MSFT", Assert.Single((Await lists.ListDataAsync(ld, Nothing, Nothing)).data).Sym)
        Assert.True((Await lists.RemoveSymbolFromWL(wl.i, "6363", Nothing)).data)
        Assert.Empty((Await lists.ListDataAsync(ld, Nothing, Nothing)).data)
    End Function

    <Fact>
    Public Async Function ListDataSortsAndPages() As Task
        Await SignedIn()
        Dim lists As New ListService
        Dim ld As New ListData With {.ListID = "101", .mode = "List", .sort = "price", .dir = "asc", .page = 2}
        Dim r = Await lists.ListDataAsync(ld, Nothing, Nothing)
        ' 30 rows over 2 pages, with 10 on the second page, fits 20 rows per page.
        Assert.Equal(30, r.RowCount)
        Assert.Equal(2, r.pgN)
        Assert.Equal(2, r.pgs)
        Assert.Equal(10, r.data.Count)
        ' Rows on the page must already be in ascending price order. As this is the last page, its
        ' last row holds the list's highest price.
        Assert.Equal(r.data.OrderBy(Function(x) x.Pr).Select(Function(x) x.Sym), r.data.Select(Function(x) x.Sym))
        Assert.Equal("UNH", r.data.Last().Sym)
    End Function

    <Fact>
    Public Async Function SymbolQuoteComputesTheChange() As Task
        Await SignedIn()
        Dim q = (Await New ListService().SymbolQuote(6363, Nothing)).data
        Assert.Equal("MSFT", q.Sym)
        Assert.Equal(415.2F, q.Pr)
        ' Net is compared to two decimal places since it is computed in Single arithmetic.
        Assert.Equal(3.35F, q.Net, 2)
    End Function

    <Fact>
    Public Async Function PortfolioPnlFromPositionsAndLastPrices() As Task
        Await SignedIn()
        Dim p = Await New ListService().PortfolioPnl(5001, "symbol", True)
        Assert.Equal({"AAPL", "MSFT", "NVDA"}, p.Positions.Select(Function(x) x.Symbol))
        ' (228.40-235.00)*50 + (415.20-380.50)*100 + (138.25-120.25)*200
        Assert.Equal(6740D, p.AccountUnreal)
        ' Account value is 50000 plus each position at its last price: 228.40 × 50 = 11420, 415.20
        ' × 100 = 41520 and 138.25 × 200 = 27650.
        Assert.Equal(50000D + 11420D + 41520D + 27650D, p.AccountValue)
    End Function
End Class
