Imports System.Globalization
Imports System.Threading
Imports RALNELOR.Mobile.Interfaces
Imports RALNELOR.Mobile.Massive
Imports RALNELOR.Mobile.Massive.Socket.Packets
Imports RALNELOR.Mobile.Massive.Socket.Packets.MarketData
Imports RALNELOR.Mobile.Massive.ViewModel

''' <summary>
''' Stands for the socket: records what the services send, and takes their log.
''' </summary>
Public Class RecordingSender
    Implements IPacketSender, ILog
    ''' <summary>
    ''' Every packet given to Send or SendSecure is appended here in call order. Each test gets a
    ''' new test-class instance, so each test starts with a new, empty list.
    ''' </summary>
    Public Sent As New List(Of MobileDataPackage)
    Public Sub Send(packet As MobileDataPackage) Implements IPacketSender.Send
        Sent.Add(packet)
    End Sub
    ''' <summary>
    ''' Recorded exactly like Send, with allowSmallKey ignored, so the tests cannot tell a secure
    ''' send from a plain one.
    ''' </summary>
    Public Sub SendSecure(packet As MobileDataPackage, allowSmallKey As Boolean) Implements IPacketSender.SendSecure
        Sent.Add(packet)
    End Sub
    ''' <summary>
    ''' The logging members do nothing, so services can log without affecting any assertion.
    ''' </summary>
    Public Sub Log(type As ILog.LogType, message As String) Implements ILog.Log
    End Sub
    Public Sub Log(type As ILog.LogType, message As String, ex As Exception) Implements ILog.Log
    End Sub
    Public Sub Debug(message As String) Implements ILog.Debug
    End Sub
    Public Sub Debug(message As String, ParamArray args() As String) Implements ILog.Debug
    End Sub
    Public Sub Info(message As String) Implements ILog.Info
    End Sub
    Public Sub Info(message As String, ParamArray args() As String) Implements ILog.Info
    End Sub
    Public Sub Warn(message As String) Implements ILog.Warn
    End Sub
    Public Sub Warn(message As String, ParamArray args() As String) Implements ILog.Warn
    End Sub
    Public Sub [Error](message As String, ex As Exception) Implements ILog.Error
    End Sub
End Class

''' <summary>
''' Holds the continuations posted to it until the test runs them, so the test picks what runs
''' between a timeout and the code that awaits it.
''' </summary>
Public Class HeldContext
    Inherits SynchronizationContext
    ''' <summary>
    ''' A blocking collection lets the test wait, with a timeout, for a continuation that another
    ''' thread posts.
    ''' </summary>
    Public ReadOnly Posted As New System.Collections.Concurrent.BlockingCollection(Of Action)
    ''' <summary>
    ''' Post only queues the callback with its state, and nothing runs until the test takes the
    ''' action and calls it. Send is not overridden, so synchronous sends still run inline through
    ''' the base class.
    ''' </summary>
    Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
        Posted.Add(Sub() d(state))
    End Sub
End Class

''' <summary>
''' The services are reached through shared members of ClientPacketHandler (Auth, Broker, MarketData
''' and the rest), so their state and any handlers added here outlive one test. Only rec and cph are
''' fresh per test.
''' </summary>
Public Class MassiveTests
    Private ReadOnly rec As New RecordingSender
    ''' <summary>
    ''' rec serves as both the packet sender and the log, and the constructor also passes it to
    ''' Register.
    ''' </summary>
    Private ReadOnly cph As New ClientPacketHandler(rec)

    Public Sub New()
        ' Expected strings such as "42:12.34:True", "Last -2.00%" and "$2.50K" depend on the
        ' decimal separator, so the culture is fixed before any test formats a number.
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        cph.Register(rec)
    End Sub

    ''' <summary>
    ''' Runs a packet through its own serialization and hands the resulting main type, sub type and
    ''' bytes to the handler. Each test therefore goes through the same decoding path as data
    ''' arriving on the socket.
    ''' </summary>
    Private Sub Deliver(p As MobileDataPackage)
        Dim pb = p.SerializeSelf()
        cph.Handle(pb.MainType, pb.SubType, pb.Bytes, rec)
    End Sub

    ''' <summary>
    ''' Builds a server reply. ForRequest picks which request it answers, PayloadBytes holds the
    ''' serialized result, Success defaults to true and Message is a fixed placeholder.
    ''' </summary>
    Private Shared Function Result(main As MobileDataPackage.PackageType, req As MobileDataPackage.RequestType, payload As Byte(), Optional ok As Boolean = True) As RequestResultPacket
        Return New RequestResultPacket With {.MainType = main, .ForRequest = req, .Success = ok, .Message = "m", .PayloadBytes = payload}
    End Function

    <Fact>
    Public Sub LoginResultAuthenticatesAndRequestsSystemLists()
        Dim who As LoginResult = Nothing
        Dim listsUpdated As Boolean
        AddHandler ClientPacketHandler.Auth.Authenticated, Sub(lr) who = lr
        AddHandler ClientPacketHandler.SystemLists.ListsUpdated, Sub() listsUpdated = True

        ' The login reply carries a serialized LoginResult. The test expects Authenticated to
        ' receive it decoded, and exactly one packet to go out in response.
        Deliver(Result(MobileDataPackage.PackageType.Auth, MobileDataPackage.RequestType.Login, New LoginResult With {.ContactID = 7, .DisplayName = "Ann"}.Serialize))

        Assert.Equal("Ann", who.DisplayName)
        ' The sent request is rebuilt from its own bytes, so the main type and sub type checked
        ' below are the ones that survive serialization.
        Dim rp = New RequestPacket(Assert.IsType(Of RequestPacket)(Assert.Single(rec.Sent)).SerializeSelf.Bytes)
        Assert.Equal(MobileDataPackage.PackageType.List, rp.MainType)
        Assert.Equal(CByte(MobileDataPackage.RequestType.GetSystemLists), rp.SubType)

        Dim lists As New IDNamePairListPacket
        lists.Items.Add(New IDNamePair With {.ID = "1", .Name = "S&P 500"})
        Deliver(Result(MobileDataPackage.PackageType.List, MobileDataPackage.RequestType.GetSystemLists, lists.SerializeSelf.Bytes))
        Assert.True(listsUpdated)
    End Sub

    <Fact>
    Public Sub BrokerResultsFillAccountsAndOrders()
        Dim broker = ClientPacketHandler.Broker
        Dim updated As New List(Of Integer)
        Dim submitted As Order = Nothing, submitOk As Boolean = True
        ' OrdersUpdated receives an account id, collected so the test can check how often it fires
        ' and for which account.
        AddHandler broker.OrdersUpdated, Sub(id) updated.Add(id)
        AddHandler broker.SubmitOrderResult, Sub(o, ok, msg)
                                                 submitted = o
                                                 submitOk = ok
                                             End Sub
        Dim accounts As New BrokerageAccountPacket
        accounts.Accounts.Add(New BrokerageAccount With {.ID = 5, .Name = "Paper", .isSimulated = True})
        Dim ord = Order.NewOrder()
        ord.Symbol = "MSFT"
        ord.Quantity = 10

        ' Three replies arrive in turn: the account list, the orders of account 5, and a placement
        ' that failed but still carries the order as its payload.
        Deliver(Result(MobileDataPackage.PackageType.Broker, MobileDataPackage.RequestType.GetAccounts, accounts.SerializeSelf.Bytes))
        Deliver(Result(MobileDataPackage.PackageType.Broker, MobileDataPackage.RequestType.GetOrders,
                       BrokerOrderSerialize.SerializeList(New AccountFilter With {.AccountID = 5}, New List(Of Order) From {ord})))
        Deliver(Result(MobileDataPackage.PackageType.Broker, MobileDataPackage.RequestType.PlaceOrder, BrokerOrderSerialize.Serialize(ord), False))

        Assert.Equal("Paper", Assert.Single(broker.AllAccounts).Name)
        ' A single 5 means only the GetOrders reply raised OrdersUpdated; neither the accounts
        ' reply nor the failed placement did.
        Assert.Equal({5}, updated)
        Assert.Equal("MSFT", Assert.Single(broker.OrdersForAccount(5)).Symbol)
        Assert.Equal(10D, submitted.Quantity)
        ' submitOk starts true, so false here can only come from the Success flag of the
        ' PlaceOrder reply.
        Assert.False(submitOk)
    End Sub

    <Fact>
    Public Sub BrokerHandleReportsAHandledPacket()
        Dim pb = Result(MobileDataPackage.PackageType.Broker, MobileDataPackage.RequestType.GetAccounts, New BrokerageAccountPacket().SerializeSelf.Bytes).SerializeSelf
        ' Handle is expected to return true for a broker reply it understands, here an empty
        ' account list.
        Assert.True(ClientPacketHandler.Broker.Handle(pb.MainType, pb.SubType, pb.Bytes, rec))
    End Sub

    <Fact>
    Public Sub MarketDataPacketsRaiseMarketData()
        Dim ticks As New List(Of String)
        ' Each tick is recorded as id, value and delayed flag. The expected strings show values
        ' raised with two decimal places, so 3.5 arrives as 3.50.
        AddHandler ClientPacketHandler.MarketData.MarketData, Sub(id, value, dt, delayed, bats) ticks.Add($"{id}:{value}:{delayed}")
        Dim bulk As New MarketDataBulkPacket
        ' 70000 is beyond the unsigned 16-bit range and 1234567.5 has seven integer digits. With
        ' the negative third entry, these check that large ids, large values and signs survive the
        ' bulk encoding.
        bulk.Packets.Add(New MarketDataPacket With {.StockID = 70000, .Value = 1234567.5D})
        bulk.Packets.Add(New MarketDataPacket With {.StockID = 2, .Value = 3.5D})
        bulk.Packets.Add(New MarketDataPacket With {.StockID = 3, .Value = -700.25D})

        Deliver(New MarketDataPacket With {.StockID = 42, .Value = 12.34D, .isDelayed = True})
        ' The bid/ask packet is delivered in between but adds no entry, since the expected list
        ' holds nothing for symbol 7.
        Deliver(New BidAskPacket With {.BidAsk = New BidAsk With {.SymbolID = 7, .Ask = 12.35D, .Bid = 12.3D, .AskSize = 100, .BidSize = 200}})
        Deliver(bulk)

        ' The single packet comes first, then the bulk entries in the order they were added.
        Assert.Equal({"42:12.34:True", "70000:1234567.50:False", "2:3.50:False", "3:-700.25:False"}, ticks)
    End Sub

    <Fact>
    Public Sub MarketDataUnsubscribesTheSetItSubscribed()
        Dim symbols As New HashSet(Of Integer) From {6363, 42}
        ClientPacketHandler.MarketData.Subscribe(symbols)
        ClientPacketHandler.MarketData.Unsubscribe(symbols)

        ' Cast throws if anything other than a subscription packet was sent, so this also checks
        ' that nothing else went out.
        Dim sent = rec.Sent.Cast(Of MarketDataSubscription).ToList
        Assert.Equal({6363, 42}, sent(0).Subscribe)
        ' The same set given to Subscribe and Unsubscribe yields one packet each, both naming the
        ' two ids in insertion order.
        Assert.Equal({6363, 42}, sent(1).Unsubscribe)
    End Sub

    <Fact>
    Public Sub UserItemListsStayWholeWhileRepliesArrive()
        Dim lists As New IDNamePairListPacket
        lists.Items.Add(New IDNamePair With {.ID = "1", .Name = "Tech"})
        lists.Items.Add(New IDNamePair With {.ID = "2", .Name = "Energy"})
        ' The user-item type is cast into the RequestType slot, which is how a user item list
        ' reply names its kind.
        Dim reply = Result(MobileDataPackage.PackageType.UserItemList, CType(MobileDataPackage.UserItemTypeEnum.WatchLists, MobileDataPackage.RequestType), lists.SerializeSelf.Bytes)
        Deliver(reply)

        Dim names As New List(Of String)
        ' The same reply is delivered again during the loop. The test expects the enumeration
        ' neither to fail nor to change, reading the two names once each.
        For Each item In ClientPacketHandler.UserItems.Watchlists
            names.Add(item.Name)
            ' The next reply, handled on the socket's thread while the list is read.
            Deliver(reply)
        Next
        Assert.Equal({"Tech", "Energy"}, names)
    End Sub

    <Fact>
    Public Sub AutoResetSignalSetAsTheWaitTimesOutIsNotLost()
        ' Starts unsignalled, so the wait below can only end by timeout or by a later Set.
        Dim signal As New AsyncAutoResetEvent(False)
        Dim held As New HeldContext
        Dim before = SynchronizationContext.Current
        ' The held context is current only while WaitAsync starts, so the continuations it awaits
        ' are posted to held. After it is restored, the test's own code runs normally.
        SynchronizationContext.SetSynchronizationContext(held)
        Dim stopWaiting As New CancellationTokenSource
        ' Ten minutes keeps the real timeout out of play; cancelling the token is what ends the
        ' delay.
        Dim wait = signal.WaitAsync(TimeSpan.FromMinutes(10), stopWaiting.Token)
        SynchronizationContext.SetSynchronizationContext(before)

        ' The cancelled delay wins; what follows it waits in the context while Set runs.
        stopWaiting.Cancel()
        Dim timedOut As Action = Nothing
        ' TryTake waits up to ten seconds for the posted continuation. Once it is taken, the delay
        ' has ended but the code after it has not yet run.
        Assert.True(held.Posted.TryTake(timedOut, 10000))
        ' Set runs in that gap, between the delay finishing and the waiter deciding it timed out.
        signal.Set()
        timedOut()
        ' True means the signal set in the gap went to this waiter rather than being lost.
        Assert.True(wait.Result)
    End Sub

    <Fact>
    Public Sub OrderSurvivesBytesAndSaveString()
        ' The order sets a varied group of fields, including a nullable max floor, a leg, a modify
        ' id and relative stop settings. Both round trips below therefore cover more than the
        ' basic fields.
        Dim ord = Order.NewOrder()
        ord.Symbol = "IBM"
        ord.Side = IOrder.OrderSide.Cover
        ord.OrdrType = IOrder.OrderTypeEnum.StopLimit
        ord.LimitPrice = 101.25D
        ord.MaxFloor = 300
        ord.SetModifyIDFromDB(9)
        ord.Legs.Add(New OrderLeg With {.BFCID = 3, .Side = IOrder.OrderSide.Sell, .RatioQuantity = 2})
        ord.RelativeStopSettings.RelativeTo = RelativePriceSettings.ePriceRelativeTo.eBid

        Dim copy = Order.NewOrder()
        copy.fromBytes(ord.toBytes)
        Dim saved = Order.NewOrder()
        saved.FromSaveString(ord.ToSaveString)

        For Each o In {copy, saved}
            ' ToString is compared as a broad check, then fields it may not show are checked on
            ' their own.
            Assert.Equal(ord.ToString, o.ToString)
            Assert.Equal(300D, o.MaxFloor.Value)
            Assert.Equal(2D, Assert.Single(o.Legs).RatioQuantity)
            Assert.Equal(RelativePriceSettings.ePriceRelativeTo.eBid, o.RelativeStopSettings.RelativeTo)
        Next
    End Sub

    <Fact>
    Public Sub RelativeSettingsCalculateAndDescribe()
        Dim ord = Order.NewOrder()
        ord.OrdrType = IOrder.OrderTypeEnum.Limit
        ' These are the order's own limit and quantity settings, which is why changing the price
        ' below reaches the order's DataChanged event.
        Dim price = ord.RelativeLimitSettings
        price.RelativeTo = RelativePriceSettings.ePriceRelativeTo.eLast
        price.ValueMode = RelativePriceSettings.eRelPriceValMode.ePercent
        price.RelativeOffset = -2
        Dim qty = ord.RelativeQuantitySettings
        qty.RelativeTo = RelativeQuantitySettings.eQuantityRelativeTo.ePercentCash
        qty.RelativePercent = 25

        ' A -2 percent offset from a last price of 50 gives 50 × 0.98 = 49.
        Assert.Equal(49D, price.CalculatePrice(New RelativePriceSettings.CalcPriceArgs With {.Last = 50D}).Value)
        Assert.Equal("Last -2.00%", price.Description)
        ' 25 percent of 10000 cash is 2500, which at an estimated price of 12.5 buys 2500 / 12.5 =
        ' 200 shares.
        Assert.Equal(200D, qty.CalculateQuantity(New RelativeQuantitySettings.CalcQtyArgs With {.Cash = 10000D, .EstimatedPrice = 12.5D}).Value)
        Assert.Equal("25% of cash", qty.Description)

        ' EvenLots is false when saved, so reading the save string back must reset it to false
        ' after it is set true.
        Dim saved = qty.ToSaveString
        qty.EvenLots = True
        qty.FromSaveString(saved)
        Assert.False(qty.EvenLots)

        Dim changes As New List(Of Order.eChangeType)
        AddHandler ord.DataChanged, Sub(c) changes.Add(c)
        ' Setting the limit price value is expected to raise DataChanged exactly once, with
        ' eLimit.
        price.Value = 48.5D
        Assert.Equal({Order.eChangeType.eLimit}, changes)
    End Sub

    <Fact>
    Public Sub DollarQuantityDescribesCents()
        Dim qty As New RelativeQuantitySettings(Nothing)
        qty.RelativeTo = RelativeQuantitySettings.eQuantityRelativeTo.eDollars
        qty.RelativeDollars = 2500
        ' 2500 dollars is shown scaled to thousands with two decimals.
        Assert.Equal("$2.50K", qty.Description)
    End Sub

    <Fact>
    Public Sub FormatLargeNumberScales()
        ' Each value is formatted with two decimals. 1.5e9 becomes 1.50B, -2500 keeps its sign as
        ' -2.50K, a million stays in thousands with a group separator as 1,000.00K, and 999 gets
        ' no suffix.
        Assert.Equal({"1.50B", "-2.50K", "1,000.00K", "999.00"},
                     {1500000000.0, -2500.0, 1000000.0, 999.0}.Select(Function(v) DisplayUtils.formatLargeNumber(v, 2)))
    End Sub

    <Fact>
    Public Sub WatchListViewStateRaisesStateChanges()
        Dim state As New WatchListViewState
        Dim changes = 0
        AddHandler state.OnStateChange, Sub() changes += 1

        ' UpdateActiveList and ToggleFilter are expected to raise OnStateChange once each, giving
        ' the count of 2. ToggleFilter returns true on its first call.
        state.UpdateActiveList("7", "Tech", WatchListViewState.ListModeEnum.Scans)
        Assert.True(state.ToggleFilter())

        Assert.Equal(2, changes)
        Assert.Equal(WatchListViewState.ListModeEnum.Scans, state.ListMode)
        Assert.Equal("Tech", state.ListName)
    End Sub
End Class
