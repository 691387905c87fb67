/*
 * Runs AtlasSocketClient directly against StandInServer, without the device. Registered creates a
 * user, stores its credentials with UserAuth.SetAuth and builds a client whose packet handler has
 * registered its services. StartAndLogIn then connects and waits for the Authenticated event.
 * Results arrive as events on the static ClientPacketHandler services, so each test hooks
 * TaskCompletionSource objects to them before making a request and awaits them through Within,
 * which gives up after 30 s.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using RALNELOR.Mobile.Atlas;
using RALNELOR.Mobile.Interfaces;
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.Massive;
using RALNELOR.Stubs.Server;

namespace RALNELOR.Tests
{
    /// <summary>
    /// Tests in this collection run one at a time and never alongside other collections, since they
    /// change shared settings and hook static handler events.
    /// </summary>
    [CollectionDefinition("ServerStandIn", DisableParallelization = true)]
    public class ServerStandInCollection
    {
    }

    /// <summary>
    /// An AtlasSocketClient session against the server stand-in, started in the test on free loopback
    /// ports with the settings pointed at it and restored after.
    /// </summary>
    [Collection("ServerStandIn")]
    public class SocketSessionTests
    {
        /// <summary>
        /// Discards every log call.
        /// </summary>
        class NoLog : ILog
        {
            public void Log(ILog.LogType type, string message) { }
            public void Log(ILog.LogType type, string message, Exception ex) { }
            public void Debug(string message) { }
            public void Debug(string message, params string[] args) { }
            public void Info(string message) { }
            public void Info(string message, params string[] args) { }
            public void Warn(string message) { }
            public void Warn(string message, params string[] args) { }
            public void Error(string message, Exception ex) { }
        }

        /// <summary>
        /// Gives a fixed app and device identity; Device returns this same object.
        /// </summary>
        class TestApp : IAppInfo, IDeviceInfo
        {
            public string AppID => "test";
            public string ClientVersion => "1.0";
            public IDeviceInfo Device => this;
            public string DeviceID => "test-device";
            public string Model => "test";
            public string Version => "1";
            public IDeviceInfo.PlatformEnum Platform => IDeviceInfo.PlatformEnum.Android;
        }

        static async Task<T> Within<T>(TaskCompletionSource<T> tcs)
        {
            // WaitAsync throws a TimeoutException if no result has come within 30 s, so a missing
            // event fails the test instead of hanging it.
            return await tcs.Task.WaitAsync(TimeSpan.FromSeconds(30));
        }

        /// <summary>A new user signed in on the web, and a client whose services ClientPacketHandler has registered, not yet started.</summary>
        static async Task<(MobileAuth auth, AtlasSocketClient client)> Registered(string email)
        {
            var auth = await new UserService().Create("Nick", email, "pw", "pw", false, new TestApp());
            // The client logs in with these saved credentials, so they are set before the client
            // is built.
            UserAuth.SetAuth(auth.cid, auth.wid, auth.token, auth.dt, auth.rt, DateTime.Now);
            var log = new NoLog();
            var handler = new ClientPacketHandler(log);
            var state = new AppState();
            // AppState reads the socket address from the settings that UseSettings pointed at the
            // server.
            var client = new AtlasSocketClient(log, handler, 5000, state.SocketIP, state.SocketPort);
            // Done here, before StartAndLogIn starts the client.
            handler.Register(client);
            return (auth, client);
        }

        static async Task<LoginResult> StartAndLogIn(AtlasSocketClient client)
        {
            // RunContinuationsAsynchronously keeps the awaiting test from resuming on the socket's
            // thread inside the event handler.
            var loggedIn = new TaskCompletionSource<LoginResult>(TaskCreationOptions.RunContinuationsAsynchronously);
            // Subscribed before the start so the login event cannot be missed; TrySetResult
            // ignores any later result.
            ClientPacketHandler.Auth.Authenticated += lr => loggedIn.TrySetResult(lr);
            client.StartAndStayConnected();
            return await Within(loggedIn);
        }

        [Fact]
        public async Task SessionLogsInListsAccountsPlacesAndListsAnOrder()
        {
            using var server = StandInServer.Start();
            // Disposed before the server, in reverse order of creation, which restores the
            // settings.
            using var settings = server.UseSettings();
            var (auth, client) = await Registered("socket@example.test");
            var listsIn = new TaskCompletionSource<bool>(TaskCreationOptions.RunContinuationsAsynchronously);
            var placed = new TaskCompletionSource<(Order order, bool ok)>(TaskCreationOptions.RunContinuationsAsynchronously);
            var listed = new TaskCompletionSource<int>(TaskCreationOptions.RunContinuationsAsynchronously);
            // Each event is hooked before the request that raises it is made.
            ClientPacketHandler.SystemLists.ListsUpdated += () => listsIn.TrySetResult(true);
            ClientPacketHandler.Broker.SubmitOrderResult += (o, ok, message) => placed.TrySetResult((o, ok));
            ClientPacketHandler.Broker.OrdersUpdated += id => listed.TrySetResult(id);

            Assert.Equal(auth.cid, (await StartAndLogIn(client)).ContactID);
            // The system lists arrive after login without being requested.
            Assert.True(await Within(listsIn));

            var broker = ClientPacketHandler.Broker;
            broker.UpdateAccounts();
            // Polls every 50 ms, at most 600 times (about 30 s), until the accounts have arrived.
            for (int i = 0; i < 600 && broker.AllAccounts().Count == 0; i++) await Task.Delay(50);
            // Single fails unless exactly one account is simulated.
            var account = broker.AllAccounts().Single(a => a.isSimulated);

            var order = Order.NewOrder();
            order.AccountID = account.ID;
            order.BFCID = 6363;
            order.Quantity = 10;
            broker.SubmitOrder(order);
            var result = await Within(placed);
            Assert.True(result.ok);
            // The server assigns a positive order ID.
            Assert.True(result.order.OrderID > 0);

            broker.UpdateOrders(account.ID);
            // OrdersUpdated reports the ID of the account whose orders came in.
            Assert.Equal(account.ID, await Within(listed));
            // The account holds exactly one order, the one just placed.
            var stored = Assert.Single(broker.OrdersForAccount(account.ID));
            Assert.Equal(result.order.OrderID, stored.OrderID);
            Assert.Equal("MSFT", stored.Symbol);
        }

        [Fact]
        public async Task SessionGetsMarketDataAndUserItemLists()
        {
            using var server = StandInServer.Start();
            using var settings = server.UseSettings();
            var (_, client) = await Registered("items@example.test");
            await StartAndLogIn(client);
            var quote = new TaskCompletionSource<(int id, decimal value, bool delayed)>(TaskCreationOptions.RunContinuationsAsynchronously);
            var templates = new TaskCompletionSource<List<IDNamePair>>(TaskCreationOptions.RunContinuationsAsynchronously);
            var lists = new TaskCompletionSource<List<IDNamePair>>(TaskCreationOptions.RunContinuationsAsynchronously);
            var scans = new TaskCompletionSource<List<IDNamePair>>(TaskCreationOptions.RunContinuationsAsynchronously);
            ClientPacketHandler.MarketData.MarketData += (id, value, dt, delayed, bats) => quote.TrySetResult((id, value, delayed));
            var items = ClientPacketHandler.UserItems;
            items.ChartTemplatesUpdated += l => templates.TrySetResult(l);
            items.WatchListsUpdated += l => lists.TrySetResult(l);
            items.ScansUpdated += l => scans.TrySetResult(l);

            ClientPacketHandler.MarketData.Subscribe(6363);
            // The first quote for the subscribed ID comes back marked as delayed.
            Assert.Equal((6363, 415.20m, true), await Within(quote));

            // The three requests go out back to back; each answer is matched by its own event.
            items.UpdateChartTemplates();
            items.UpdateWatchlists();
            items.UpdateScans();
            Assert.Equal(new[] { "Price and Volume", "Moving Averages", "Momentum" }, (await Within(templates)).Select(i => i.Name));
            Assert.Equal("My Watchlist", Assert.Single(await Within(lists)).Name);
            // Scans are compared by ID, while the other lists are compared by name.
            Assert.Equal(new[] { "S1", "S2", "S3", "S4" }, (await Within(scans)).Select(i => i.ID));
        }
    }
}
