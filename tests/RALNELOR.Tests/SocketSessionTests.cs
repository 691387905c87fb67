using System;
using System.Linq;
using System.Threading.Tasks;
using RALNELOR.Mobile.Atlas;
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.Massive;
using RALNELOR.Stubs.Server;

namespace RALNELOR.Tests
{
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
            return await tcs.Task.WaitAsync(TimeSpan.FromSeconds(10));
        }

        [Fact]
        public async Task SessionLogsInListsAccountsPlacesAndListsAnOrder()
        {
            using var server = StandInServer.Start();
            using var settings = server.UseSettings();
            var auth = await new UserService().Create("Nick", "socket@example.test", "pw", "pw", false, new TestApp());
            UserAuth.SetAuth(auth.cid, auth.wid, auth.token, auth.dt, auth.rt, DateTime.Now);

            var log = new NoLog();
            var handler = new ClientPacketHandler(log);
            var state = new AppState();
            var client = new AtlasSocketClient(log, handler, 5000, state.SocketIP, state.SocketPort);
            handler.Register(client);
            var loggedIn = new TaskCompletionSource<LoginResult>(TaskCreationOptions.RunContinuationsAsynchronously);
            var listsIn = new TaskCompletionSource<bool>(TaskCreationOptions.RunContinuationsAsynchronously);
            var placed = new TaskCompletionSource<(Order order, bool ok)>(TaskCreationOptions.RunContinuationsAsynchronously);
            var listed = new TaskCompletionSource<int>(TaskCreationOptions.RunContinuationsAsynchronously);
            ClientPacketHandler.Auth.Authenticated += lr => loggedIn.TrySetResult(lr);
            ClientPacketHandler.SystemLists.ListsUpdated += () => listsIn.TrySetResult(true);
            ClientPacketHandler.Broker.SubmitOrderResult += (o, ok, message) => placed.TrySetResult((o, ok));
            ClientPacketHandler.Broker.OrdersUpdated += id => listed.TrySetResult(id);

            client.StartAndStayConnected();
            Assert.Equal(auth.cid, (await Within(loggedIn)).ContactID);
            Assert.True(await Within(listsIn));

            var broker = ClientPacketHandler.Broker;
            broker.UpdateAccounts();
            for (int i = 0; i < 100 && broker.AllAccounts().Count == 0; i++) await Task.Delay(50);
            var account = broker.AllAccounts().Single(a => a.isSimulated);

            var order = Order.NewOrder();
            order.AccountID = account.ID;
            order.BFCID = 6363;
            order.Quantity = 10;
            broker.SubmitOrder(order);
            var result = await Within(placed);
            Assert.True(result.ok);
            Assert.True(result.order.OrderID > 0);

            broker.UpdateOrders(account.ID);
            Assert.Equal(account.ID, await Within(listed));
            var stored = Assert.Single(broker.OrdersForAccount(account.ID));
            Assert.Equal(result.order.OrderID, stored.OrderID);
            Assert.Equal("MSFT", stored.Symbol);
        }
    }
}
