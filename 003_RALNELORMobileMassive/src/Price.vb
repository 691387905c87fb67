' Defines the data shapes exchanged between the mobile client and its services, and the dispatcher
' that routes incoming packets to the service sockets. ClientPacketHandler.Register must run
' before Handle: it builds five service sockets that share one IPacketSender and records each
' under the main packet-type bytes it claims. Handle looks up the incoming main-type byte in that
' shared table and passes the packet to the matching socket. LoginResult and IDNamePair turn
' themselves into bytes and back with BinaryWriter and BinaryReader, and the DataContract classes
' carry column data under short member names.
Imports System.Runtime.Serialization

Public Class Position
    Public Property Currency As String
    Public Property AccountID As Integer
    Public Property BFCID As Integer
    Public Property TotalQuantity As Decimal
    Public Property TotalCost As Decimal
    Public Property MarketPrice As Decimal
    Public Property MarketValue As Decimal
    Public Property AverageCost As Decimal
    Public Property UnrealizedPNL As Decimal
    Public Property UnrealizedPct As Decimal
    Public Property UnrealizedPNLToday As Decimal
    Public Property RealizedPNL As Decimal
    Public Property Net As Decimal
    Public Property Pct As Decimal
    Public Property Symbol As String
    Public Property Desc As String
    Public Property TodayPnL As Decimal
End Class

Public Class PositionPNL
    Public Property Positions As IEnumerable(Of Position)
    Public Property AccountUnreal As Decimal
    Public Property AccountPNL As Decimal
    Public Property Cash As Decimal
    Public Property AccountValue As Decimal
    Public Property dt As String
End Class

Public Class SharesTraded
    Implements ISharesTraded

    Public Property Filled As Decimal Implements ISharesTraded.Filled
    Public Property FilledPrice As Decimal Implements ISharesTraded.FilledPrice
    Public Property TotalFilled As Decimal Implements ISharesTraded.TotalFilled
    Public Property AveragePrice As Decimal Implements ISharesTraded.AveragePrice
    Public Property Remaining As Decimal Implements ISharesTraded.Remaining
    Public Property Traded As Date Implements ISharesTraded.Traded
    Public Property Cancelled As Date? Implements ISharesTraded.Cancelled
    Public Property Corrected As Date? Implements ISharesTraded.Corrected

    Public Property OrderID As Long Implements ISharesTraded.OrderID
    Public Property SymbolID As Integer Implements ISharesTraded.SymbolID
    Public Property EventID As String Implements ISharesTraded.EventID
    Public Property AccountID As Integer Implements ISharesTraded.AccountID
    Public Property CommisionCurrency As String Implements ISharesTraded.CommisionCurrency

    Public Property Commision As Decimal? Implements ISharesTraded.Commision
    Public Property RelizedProfitLoss As Decimal? Implements ISharesTraded.RelizedProfitLoss
    Public Property aYield As Decimal? Implements ISharesTraded.aYield
    Public Property YieldRedemptionDate As Date? Implements ISharesTraded.YieldRedemptionDate
End Class

'Use this for serialization 
<DataContract>
Public Class ColumnDataValue
    ''' <summary>
    ''' The list is written under the member name "v", not "Values", so any reader of the serialized
    ''' form must look for that key.
    ''' </summary>
    <DataMember(Name:="v")>
    Public Property Values As List(Of String)

    ''' <summary>
    ''' Creating the list here means Values is never Nothing after construction, so callers can Add
    ''' to it straight away.
    ''' </summary>
    Public Sub New()
        Values = New List(Of String)
    End Sub

    ''' <summary>
    ''' Me.New runs first so the list exists before the single value is added, giving a one-element
    ''' list.
    ''' </summary>
    Public Sub New(val As String)
        Me.New()
        Values.Add(val)
    End Sub
End Class

<DataContract>
Public Class ColumnSetResult
    ''' <summary>
    ''' Columns, unlike Symbols and Data, has no initializer, so it stays Nothing until a caller
    ''' assigns it.
    ''' </summary>
    <DataMember>
    Public Property Columns As List(Of BaseColumn)
    <DataMember>
    Public Property Symbols As New List(Of StockSymbol)
    <DataMember>
    Public Property Data As New Dictionary(Of String, List(Of ColumnDataValue))

    <DataMember>
    Public Property isMarketOpen As Boolean
    <DataMember>
    Public Property MinutesUntilClose As Integer
    <DataMember>
    Public Property MinutesUntilOpen As Integer

    ''' <summary>
    ''' These three lists use the short names sv, ss and si in the serialized form.
    ''' </summary>
    <DataMember(Name:="sv")>
    Public Property SortedValues As List(Of String)
    <DataMember(Name:="ss")>
    Public Property SortedSymbols As List(Of String)
    <DataMember(Name:="si")>
    Public Property SortedSymbolID As List(Of Integer)

End Class

''' <summary>
''' Public nullable fields let either side of the quote, or its size, be absent independently.
''' </summary>
Public Class BidAsk
    Public Ask As Decimal?
    Public Bid As Decimal?
    Public BidSize As Integer?
    Public AskSize As Integer?
    Public SymbolID As Integer
    Public DT As Date
End Class

Public Class IDNamePair
    Public Property ID As String
    Public Property Name As String
    Public Property Desc As String
    Public Property Type As String

    Public Sub New()
        ID = String.Empty
        Name = String.Empty
        Desc = String.Empty
        Type = String.Empty
    End Sub

    ''' <summary>
    ''' The four strings are read in the same order SerializeToStream writes them. BinaryWriter
    ''' prefixes each string with its length, so any change to the order or count on one side must
    ''' be made on the other.
    ''' </summary>
    Public Sub New(stream As IO.BinaryReader)
        ID = String.Empty
        Name = String.Empty
        Desc = String.Empty
        Type = String.Empty

        ID = stream.ReadString()
        Name = stream.ReadString()
        Desc = stream.ReadString()
        Type = stream.ReadString()
    End Sub

    ''' <summary>
    ''' BinaryWriter.Write(String) throws on Nothing. The constructors start every property as
    ''' String.Empty, but a caller that assigns Nothing will make this call fail.
    ''' </summary>
    Public Sub SerializeToStream(bw As IO.BinaryWriter)
        bw.Write(ID)
        bw.Write(Name)
        bw.Write(Desc)
        bw.Write(Type)
    End Sub
End Class

Public Class LoginResult
    Public Property ContactID As Integer
    Public Property DisplayName As String = String.Empty
    Public Property UniqueID As String = String.Empty
    Public Property TrackingID As String = String.Empty
    Public Property WebUserID As Integer

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Expects an Int32, three length-prefixed strings and another Int32, exactly as Serialize
    ''' writes them. A shorter array throws EndOfStreamException.
    ''' </summary>
    Public Sub New(bytes As Byte())
        Using s As New IO.MemoryStream(bytes)
            Using ad As New IO.BinaryReader(s)
                ContactID = ad.ReadInt32()
                DisplayName = ad.ReadString()
                UniqueID = ad.ReadString()
                TrackingID = ad.ReadString()
                WebUserID = ad.ReadInt32()
            End Using
        End Using
    End Sub

    Public Function Serialize() As Byte()
        Using s As New IO.MemoryStream
            Using ad As New IO.BinaryWriter(s)
                ad.Write(ContactID)
                ad.Write(DisplayName)
                ad.Write(UniqueID)
                ad.Write(TrackingID)
                ad.Write(WebUserID)
                ' ToArray copies everything written so far, so the result holds all five fields in
                ' order.
                Return s.ToArray
            End Using
        End Using
    End Function

    Public Sub SetLoggedIn(lr As LoginResult)

    End Sub
End Class

Public Class MarketDataCache
    ''' <summary>
    ''' Being Shared, one cache keyed by Integer with Single values serves every caller in the
    ''' process.
    ''' </summary>
    Public Shared YesterdayClose As New RALNELOR.Utils.Cache.TimedDictionaryCacheFetch(Of Integer, Single)()
End Class

Public Class ServiceResult(Of T)
    Public Property payload() As T
    Public Property success() As Boolean
    Public Property [error]() As String

    Public Sub New()
        success = True
    End Sub

    ''' <summary>
    ''' For a reference type T, passing Nothing gives success False with no error text. For a value
    ''' type T the check is always true, so success is True.
    ''' </summary>
    Public Sub New(data As T)
        success = data IsNot Nothing
        payload = data
    End Sub

    ''' <summary>
    ''' Leaves payload at its default and marks the result failed with the given message.
    ''' </summary>
    Public Sub New(errorMsg As String)
        success = False
        [error] = errorMsg
    End Sub
End Class

Public Class SymbolDataColumn
    Public Property DataType As Integer
    Public Property Value As Decimal?
End Class

Public Class DisplayUtils

    Public Shared Function Format(val As Double, places As Integer) As String
        Return formatLargeNumber(val, places)
    End Function

    ''' <summary>
    ''' Picks a suffix from the magnitude, with strict greater-than bounds. With places 1, a value
    ''' of 1500000 exceeds 1000000 and is shown as 1.5 with "M". Exactly 1000 gets no suffix and is
    ''' formatted as is. For -2500 the absolute value selects "K" and the sign is kept, giving
    ''' -2.5K. Group and decimal separators follow the current culture because of the "N" format.
    ''' </summary>
    Public Shared Function formatLargeNumber(val As Double, places As Integer) As String
        Dim mag As Double = Math.Abs(val)
        Dim fmt As String = "N" & places

        If mag > 1000000000 Then
            Return (val / 1000000000).ToString(fmt) & "B"
        ElseIf mag > 1000000 Then
            Return (val / 1000000).ToString(fmt) & "M"
        ElseIf mag > 1000 Then
            Return (val / 1000).ToString(fmt) & "K"
        End If

        Return val.ToString(fmt)
    End Function

End Class

Friend Class MQLColumnValue

    Public Property Value() As String
    Public Property Rank() As String

End Class

Public Class ClientPacketHandler

    ''' <summary>
    ''' Shared and not assigned in this class, so it holds whatever outside code stores in it.
    ''' </summary>
    Public Shared Instance As ClientPacketHandler
    Private _Log As ILog

    Private Shared _Auth As AuthServiceSocket
    Private Shared _Broker As BrokerServiceSocket
    Private Shared _SystemLists As ListServiceSocket
    Private Shared _MarketData As MarketDataServiceSocket
    Private Shared _UserItems As UserItemServiceSocket

    ''' <summary>
    ''' Keyed by main packet-type byte and Shared, so every ClientPacketHandler instance uses the
    ''' same table and the same sockets.
    ''' </summary>
    Private Shared handlers As New Dictionary(Of Byte, IPacketHandler)


    Public Shared ReadOnly Property SystemLists As ListServiceSocket
        Get
            Return _SystemLists
        End Get
    End Property

    Public Shared ReadOnly Property Auth As AuthServiceSocket
        Get
            Return _Auth
        End Get
    End Property

    Public Shared ReadOnly Property Broker As BrokerServiceSocket
        Get
            Return _Broker
        End Get
    End Property

    Public Shared ReadOnly Property MarketData As MarketDataServiceSocket
        Get
            Return _MarketData
        End Get
    End Property

    Public Shared ReadOnly Property UserItems As UserItemServiceSocket
        Get
            Return _UserItems
        End Get
    End Property

    Public Sub New(log As ILog)
        _Log = log
    End Sub

    ''' <summary>
    ''' Clearing first lets Register be called again, for example with a new sender, without
    ''' tripping duplicate-key errors from the earlier registration. All five sockets send through
    ''' the same sender and log through this instance's log.
    ''' </summary>
    Public Sub Register(sender As IPacketSender)
        handlers.Clear()

        _Auth = New AuthServiceSocket(_Log, sender)
        _Broker = New BrokerServiceSocket(_Log, sender)
        _SystemLists = New ListServiceSocket(_Log, sender)
        _MarketData = New MarketDataServiceSocket(_Log, sender)
        _UserItems = New UserItemServiceSocket(_Log, sender)

        ' Registration is in this order. If two sockets claim the same type byte, Dictionary.Add
        ' throws at the second one and the sockets after it are never registered.
        AddPacketHandler(_Auth)
        AddPacketHandler(_SystemLists)
        AddPacketHandler(_MarketData)
        AddPacketHandler(_Broker)
        AddPacketHandler(_UserItems)
    End Sub

    ''' <summary>
    ''' Each type byte the handler declares is mapped to it. A byte already in the table raises
    ''' ArgumentException.
    ''' </summary>
    Public Sub AddPacketHandler(handler As IPacketHandler)
        For Each b In handler.HandleTypes
            handlers.Add(b, handler)
        Next
    End Sub

    ''' <summary>
    ''' Only the main type selects the handler, and subType is passed through for it to interpret.
    ''' An unknown main type is dropped without a log entry. Exceptions from a handler are logged
    ''' and not rethrown, so one bad packet does not stop the caller.
    ''' </summary>
    Public Sub Handle(maintype As Byte, subType As Byte, bytes As Byte(), client As IPacketSender)
        Try
            Dim h As IPacketHandler = Nothing
            If handlers.TryGetValue(maintype, h) Then
                Dim handled As Boolean = h.Handle(maintype, subType, bytes, client)
                _Log.Debug($"<- Packet: {maintype} sub:{subType} handled:{handled}")
            End If
        Catch ex As Exception
            _Log.Error("Handle DP", ex)
        End Try
    End Sub

End Class

Public MustInherit Class MobileDataPackage
    Implements IPacketSerializeable

    Protected Sub New()

    End Sub

    ''' <summary>
    ''' Pairs a package type with its payload bytes so subclasses can build the result of
    ''' SerializeSelf.
    ''' </summary>
    Protected Function SerialReturn(type As PackageType, bytes As Byte()) As PacketBytes
        Return New PacketBytes(type, bytes)
    End Function

    ''' <summary>
    ''' The numeric byte values identify packages, not the names, so existing members must keep
    ''' their numbers. The gaps leave room inside each group.
    ''' </summary>
    Public Enum PackageType As Byte
        Ping = 0
        Authenticate = 1
        UpdateAuth = 2
        GetUserItem = 3
        Auth = 4
        UserItemList = 5
        SystemList = 6
        NameIDList = 7
        List = 8

        ListContent = 10


        Chart = 20

        RequestResult = 30

        SubscribeMarketData = 40
        MarketDataLast = 41
        MarketDataBidAsk = 42
        MarketDataBulk = 43
        SubscribeColumnData = 44
        MarketDataColumnSet = 45

        BrokerRequest = 50
        BrokerEvent = 51
        Broker = 52
    End Enum

    ''' <summary>
    ''' The first three members reuse BrokerRequestTypes values 1 to 3. Login and GetSystemLists sit
    ''' at 10 and 11, outside that range, so they do not collide with them.
    ''' </summary>
    Public Enum RequestType As Byte
        PlaceOrder = BrokerRequestTypes.PlaceOrder
        GetAccounts = BrokerRequestTypes.Accounts
        GetOrders = BrokerRequestTypes.Orders
        Login = 10
        GetSystemLists = 11
    End Enum

    Public Enum BrokerRequestTypes As Byte
        PlaceOrder = 1
        Accounts = 2
        Orders = 3
        Trades = 4
        Positions = 5
        Requests = 6
    End Enum

    Public Enum BrokerEventTypes As Byte
        OrderStatusUpdated = 1
        PositionsUpdated = 2
        TradeEvent = 3
    End Enum

    Public Enum UserItemTypeEnum As Byte
        UserScans = 1
        WatchLists = 2
        PortfolioList = 3
        ChartTemplates = 4
        ColumnSets = 5
    End Enum

    ''' <summary>
    ''' Each concrete package turns itself into PacketBytes, typically by calling SerialReturn with
    ''' its PackageType.
    ''' </summary>
    Public MustOverride Function SerializeSelf() As PacketBytes Implements IPacketSerializeable.SerializeSelf
End Class
