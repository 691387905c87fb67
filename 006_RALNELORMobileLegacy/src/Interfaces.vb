' Declares the contracts the mobile client codes against: device and app identity, an appendable
' log, a service for market lists, quotes and portfolios, and a user account service. Callers pass
' an IAppInfo, which exposes its IDeviceInfo, into the account calls. Many list-service calls take
' a noNetwork callback and return a task of JSONServiceResponse.
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Net.NetworkInformation
Imports Newtonsoft.Json.Linq
Imports System.Threading.Tasks
Imports RALNELOR.Mobile.Massive

Public Interface IDeviceInfo

    ''' <summary>
    ''' Values are explicit integers starting at 1, so the default 0 of an unset PlatformEnum
    ''' matches no named platform.
    ''' </summary>
    Enum PlatformEnum As Integer

        Android = 1
        iOS = 2
        WinPhone = 3

    End Enum

    ReadOnly Property DeviceID() As String
    ReadOnly Property Model() As String
    ReadOnly Property Version() As String
    ReadOnly Property Platform() As PlatformEnum

End Interface


Public Interface IAppInfo

    ReadOnly Property AppID() As String
    ReadOnly Property ClientVersion() As String
    ReadOnly Property Device() As IDeviceInfo


End Interface


Public Interface IAppLog

    ''' <summary>
    ''' Takes another IAppLog, so logs can be attached to one another.
    ''' </summary>
    Sub AddApender(log As IAppLog)
    Sub Log(message As String)
    Sub Log(message As String, ParamArray format As Object())

    Function Lines() As List(Of String)

End Interface

''' <summary>
''' Starts at 1, so a zero FetchSource matches no named member.
''' </summary>
Public Enum FetchSource As Integer

    Remote = 1
    OfflineCache = 2

End Enum


Public Interface IListService

    Function SystemLists() As Task(Of IEnumerable(Of WatchList))

    ReadOnly Property UserWatchLists() As List(Of NameIDPair)

    ''' <summary>
    ''' Watch-list edits take string IDs and report success as a JSONServiceResponse of Boolean.
    ''' SymbolQuote and SymbolDataAsync take integer symbol IDs instead.
    ''' </summary>
    Function AddSymbolToWL(WatchListID As String, SymbolID As String, noNetwork As Action) As Task(Of JSONServiceResponse(Of Boolean))
    Function RemoveSymbolFromWL(WatchListID As String, SymbolID As String, noNetwork As Action) As Task(Of JSONServiceResponse(Of Boolean))

    Function UserWatchListsAsync(noNetwork As Action) As Task(Of List(Of NameIDPair))
    Function SystemListsAsync(listID As String, noNetwork As Action) As Task(Of List(Of NameIDPair))
    Function ListDataAsync(ld As ListData, noNetwork As Action, filter As String) As Task(Of JSONServiceResponse(Of List(Of SymbolDataJsonReturn)))

    Function SymbolQuote(id As Integer, noNetwork As Action) As Task(Of JSONServiceResponse(Of SymbolQuote))

    Function SymbolDataAsync(symbols As List(Of Integer), noNetwork As Action) As Task(Of JSONServiceResponse(Of List(Of SymbolDataJsonReturn)))

    Function EasyScanDataAsync(ld As ListData, noNetwork As Action) As Task(Of JSONServiceResponse(Of List(Of SymbolDataJsonReturn)))
    Function MarketIndexes(ld As ListData, noNetwork As Action) As Task(Of JSONServiceResponse(Of List(Of SymbolDataJsonReturn)))
    Function EasyScansAsync(noNetwork As Action) As Task(Of List(Of NameIDPair))

    ''' <summary>
    ''' There are two overload pairs. One selects positions by sort column and direction, the other
    ''' by a list of integer symbol IDs. Each has a Pnl counterpart that returns a single
    ''' PositionPNL.
    ''' </summary>
    Function Portfolio(accountID As Integer, sortBy As String, asc As Boolean) As Task(Of IEnumerable(Of Position))
    Function PortfolioPnl(accountID As Integer, sortBy As String, asc As Boolean) As Task(Of PositionPNL)

    Function Portfolio(accountID As Integer, symbols As List(Of Integer)) As Task(Of IEnumerable(Of Position))
    Function PortfolioPnl(accountID As Integer, symbols As List(Of Integer)) As Task(Of PositionPNL)

End Interface


Public Interface IUserService

    ''' <summary>
    ''' LoginAsync, ReAuthenticate, Create, EmailExists and ForgotPassword each take an IAppInfo and
    ''' return a task of MobileAuth.
    ''' </summary>
    Function LoginAsync(un As String, pw As String,
                        appInfo As IAppInfo) As Task(Of Interfaces.MobileAuth)

    Function ReAuthenticate(appInfo As IAppInfo) As Task(Of Interfaces.MobileAuth)

    Function UserChartTemplates(noNetwork As Action) As Task(Of JSONServiceResponse(Of List(Of NameIDPair)))

    ''' <summary>
    ''' This is the only IUserService member that returns its result directly rather than as a Task.
    ''' </summary>
    Function isNetworkReachable() As Boolean

    Function Create(name As String,
                    email As String, pw As String, verify As String, optIn As Boolean,
                    appInfo As IAppInfo) As Task(Of Interfaces.MobileAuth)

    Function EmailExists(email As String, appInfo As IAppInfo) As Task(Of Interfaces.MobileAuth)

    Function ForgotPassword(email As String, appInfo As IAppInfo) As Task(Of Interfaces.MobileAuth)

    Function BrokerageAccounts() As Task(Of IEnumerable(Of BrokerageAccount))

End Interface
