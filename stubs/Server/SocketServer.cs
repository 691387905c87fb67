// Stand-in for the socket server: accepts TCP on 127.0.0.1, reads and writes Atlas frames (AtlasDP),
// answers pings, completes the handshake with its own 3072-bit RSA key, checks and decrypts secure
// packets and sends secure replies, and serves the login, the system lists, the user item lists
// (chart templates, watchlists, scans), market data subscriptions (one answer of last prices, no
// stream) and the broker requests (accounts, orders by account, placing an order) with part 003's
// packets and serializers.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Threading;
using RALNELOR.Mobile.Atlas;
using RALNELOR.Mobile.Massive;
using RALNELOR.Mobile.Massive.Socket.Packets;
using RALNELOR.Mobile.Massive.Socket.Packets.MarketData;

namespace RALNELOR.Stubs.Server
{
    public class SocketServer
    {
        const byte SpecialMainType = 254;
        const byte Handshake = 1, HandshakeReturn = 2, EncryptedAndSigned = 50;

        readonly ServerData db;
        readonly RSACryptoServiceProvider key = new RSACryptoServiceProvider(3072);
        TcpListener listener;
        readonly List<Session> sessions = new List<Session>();

        public int Port { get; private set; }
        public string PublicKeyXml => key.ToXmlString(false);

        public SocketServer(ServerData data)
        {
            db = data;
        }

        public void Start()
        {
            listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            new Thread(Accept) { IsBackground = true, Name = "socket accept" }.Start();
        }

        public void Stop()
        {
            try { listener.Stop(); } catch (Exception) { }
            lock (sessions)
                foreach (var s in sessions) s.Close();
        }

        void Accept()
        {
            while (true)
            {
                Socket sock;
                try { sock = listener.AcceptSocket(); }
                catch (Exception) { return; }
                var s = new Session(this, sock);
                lock (sessions) sessions.Add(s);
                new Thread(s.Run) { IsBackground = true, Name = "socket session" }.Start();
            }
        }

        /// <summary>RSA over an array longer than one block: each block is written as its length (Int32) and the encrypted bytes.</summary>
        static byte[] EncryptLong(byte[] data, RSA rsa)
        {
            using (var ms = new MemoryStream())
            using (var w = new BinaryWriter(ms))
            {
                for (int at = 0; at < data.Length; at += 50)
                {
                    var block = rsa.Encrypt(data.Skip(at).Take(50).ToArray(), RSAEncryptionPadding.OaepSHA1);
                    w.Write(block.Length);
                    w.Write(block);
                }
                return ms.ToArray();
            }
        }

        static byte[] DecryptLong(byte[] data, RSA rsa)
        {
            using (var ms = new MemoryStream())
            using (var r = new BinaryReader(new MemoryStream(data)))
            {
                while (r.BaseStream.Position < r.BaseStream.Length)
                {
                    var block = rsa.Decrypt(r.ReadBytes(r.ReadInt32()), RSAEncryptionPadding.OaepSHA1);
                    ms.Write(block, 0, block.Length);
                }
                return ms.ToArray();
            }
        }

        class Session
        {
            readonly SocketServer server;
            readonly Socket sock;
            readonly NetworkStream stream;
            readonly object sendLock = new object();
            RSA clientKey;
            AESCrypt.AESKey shared;
            string hashKey;
            long lastReceived, lastSent;
            UserRow user;

            ServerData db => server.db;

            public Session(SocketServer server, Socket sock)
            {
                this.server = server;
                this.sock = sock;
                stream = new NetworkStream(sock, true);
            }

            public void Close()
            {
                try { stream.Close(); } catch (Exception) { }
            }

            public void Run()
            {
                try
                {
                    using (var r = new BinaryReader(stream))
                    {
                        while (true)
                        {
                            var dp = new AtlasDP(r.ReadByte(), r.ReadByte());
                            int len = r.ReadInt32();
                            dp.Data = r.ReadBytes(len);
                            if (dp.Data.Length < len) break;
                            Handle(dp);
                        }
                    }
                }
                catch (Exception)
                {
                }
                Close();
                lock (server.sessions) server.sessions.Remove(this);
            }

            void Send(AtlasDP dp)
            {
                var bytes = dp.SendArray();
                lock (sendLock) stream.Write(bytes, 0, bytes.Length);
            }

            void Handle(AtlasDP dp)
            {
                if (dp.MainType == 0)
                {
                    // A ping (sub type 0) or a ping request (4) is answered with a ping reply (1).
                    if (dp.SubType == 0 || dp.SubType == (byte)AtlasDP.eAtlasServerMessage.PingRequest)
                        Send(new AtlasDP(0, 1));
                }
                else if (dp.MainType == SpecialMainType && dp.SubType == Handshake)
                {
                    OnHandshake(dp.Data);
                }
                else if (dp.MainType == SpecialMainType && dp.SubType == EncryptedAndSigned && shared != null)
                {
                    var inner = Open(dp.Data);
                    if (inner != null) HandleSecure(inner);
                }
                else if (dp.MainType == (byte)MobileDataPackage.PackageType.SubscribeMarketData)
                {
                    MarketData(new MarketDataSubscription(dp.Data));
                }
            }

            /// <summary>Once signed in, answers the subscribed IDs of known symbols with their last prices in one bulk packet, delayed unless the user has real-time; nothing streams, so unsubscribed IDs need no work.</summary>
            void MarketData(MarketDataSubscription sub)
            {
                var bulk = new MarketDataBulkPacket();
                lock (db.Lock)
                {
                    if (user == null) return;
                    foreach (var id in sub.Subscribe.Where(db.Symbols.ContainsKey))
                        bulk.Packets.Add(new MarketDataPacket { StockID = id, Value = (decimal)db.Symbols[id].Last, marketDt = DateTime.Now, isDelayed = !user.Rt });
                }
                if (bulk.Packets.Count == 0) return;
                var pb = bulk.SerializeSelf();
                Send(new AtlasDP(pb.MainType, pb.SubType) { Data = pb.Bytes });
            }

            /// <summary>Reads the client's public key and answers with the shared AES key and the hash key, encrypted with the client's key.</summary>
            void OnHandshake(byte[] data)
            {
                using (var r = new BinaryReader(new MemoryStream(DecryptLong(data, server.key))))
                {
                    var rsa = new RSACryptoServiceProvider();
                    rsa.FromXmlString(r.ReadString());
                    clientKey = rsa;
                }
                var newShared = new AESCrypt.AESKey();
                var newHash = Convert.ToBase64String(RandomNumberGenerator.GetBytes(24));
                using (var ms = new MemoryStream())
                using (var w = new BinaryWriter(ms))
                {
                    newShared.Write(w);
                    w.Write(newHash);
                    w.Flush();
                    var reply = new AtlasDP(SpecialMainType, HandshakeReturn) { Data = EncryptLong(ms.ToArray(), clientKey) };
                    shared = newShared;
                    hashKey = newHash;
                    lastReceived = 0;
                    Send(reply);
                }
            }

            /// <summary>Checks the signature (HMAC-SHA1 with the hash key, encrypted with this server's key), decrypts, checks the header's time order and returns the frame inside; null when any check fails.</summary>
            AtlasDP Open(byte[] data)
            {
                try
                {
                    byte[] body, sig;
                    using (var r = new BinaryReader(new MemoryStream(data)))
                    {
                        body = r.ReadBytes(r.ReadInt32());
                        sig = r.ReadBytes(r.ReadInt32());
                    }
                    var expected = Hash.ComputeHashBytes(body, Hash.HashAlgorithmEnum.HMAC_SHA1, null, hashKey);
                    var got = server.key.Decrypt(sig, RSAEncryptionPadding.OaepSHA1);
                    if (!got.SequenceEqual(expected)) return null;
                    using (var r = new BinaryReader(new MemoryStream(AESCrypt.Decrypt(body, shared))))
                    {
                        r.ReadByte(); // header version
                        var ticks = r.ReadInt64();
                        if (ticks < lastReceived) return null;
                        lastReceived = ticks;
                        var inner = new AtlasDP();
                        inner.fromBytes(r.ReadBytes(r.ReadInt32()));
                        return inner;
                    }
                }
                catch (Exception)
                {
                    return null;
                }
            }

            void SendSecure(AtlasDP dp)
            {
                lock (sendLock)
                {
                    lastSent = Math.Max(DateTime.Now.Ticks, lastSent + 1);
                    byte[] body;
                    using (var ms = new MemoryStream())
                    using (var w = new BinaryWriter(ms))
                    {
                        w.Write((byte)1);
                        w.Write(lastSent);
                        var bytes = dp.SendArray();
                        w.Write(bytes.Length);
                        w.Write(bytes);
                        w.Flush();
                        body = AESCrypt.Encrypt(ms.ToArray(), shared);
                    }
                    var hash = Hash.ComputeHashBytes(body, Hash.HashAlgorithmEnum.HMAC_SHA1, null, hashKey);
                    var sig = clientKey.Encrypt(hash, RSAEncryptionPadding.OaepSHA1);
                    using (var ms = new MemoryStream())
                    using (var w = new BinaryWriter(ms))
                    {
                        w.Write(body.Length);
                        w.Write(body);
                        w.Write(sig.Length);
                        w.Write(sig);
                        w.Flush();
                        Send(new AtlasDP(SpecialMainType, EncryptedAndSigned) { Data = ms.ToArray() });
                    }
                }
            }

            void Reply(MobileDataPackage.PackageType main, MobileDataPackage.RequestType forRequest, bool success, string message, byte[] payload)
            {
                var pb = new RequestResultPacket { MainType = main, ForRequest = (byte)forRequest, Success = success, Message = message, PayloadBytes = payload ?? new byte[0] }.SerializeSelf();
                SendSecure(new AtlasDP(pb.MainType, pb.SubType) { Data = pb.Bytes });
            }

            void HandleSecure(AtlasDP dp)
            {
                lock (db.Lock)
                {
                    if (dp.MainType == (byte)MobileDataPackage.PackageType.Authenticate)
                    {
                        Login(new AuthPacket(dp.Data));
                        return;
                    }
                    var rp = new RequestPacket(dp.Data);
                    var request = (MobileDataPackage.RequestType)rp.SubType;
                    if (user == null)
                    {
                        Reply(rp.MainType, request, false, "Not signed in.", null);
                        return;
                    }
                    if (rp.MainType == MobileDataPackage.PackageType.UserItemList)
                    {
                        UserItems(rp);
                        return;
                    }
                    switch (request)
                    {
                        case MobileDataPackage.RequestType.GetSystemLists:
                            SystemLists(rp);
                            break;
                        case MobileDataPackage.RequestType.GetAccounts:
                            Accounts(rp);
                            break;
                        case MobileDataPackage.RequestType.GetOrders:
                            Orders(rp);
                            break;
                        case MobileDataPackage.RequestType.PlaceOrder:
                            PlaceOrder(rp);
                            break;
                    }
                }
            }

            /// <summary>The login carries the contact id and the token issued at sign-in on the web.</summary>
            void Login(AuthPacket ap)
            {
                var u = db.UserByToken(ap.Pass);
                if (u == null || u.Cid.ToString() != ap.UserName)
                {
                    Reply(MobileDataPackage.PackageType.Auth, MobileDataPackage.RequestType.Login, false, "Sign-in not recognized. Please sign in again.", null);
                    return;
                }
                user = u;
                var lr = new LoginResult { ContactID = u.Cid, DisplayName = string.IsNullOrEmpty(u.Name) ? u.Email : u.Name, UniqueID = u.Email, TrackingID = u.Dt ?? "", WebUserID = u.Wid };
                Reply(MobileDataPackage.PackageType.Auth, MobileDataPackage.RequestType.Login, true, "", lr.Serialize());
            }

            void SystemLists(RequestPacket rp)
            {
                var packet = new IDNamePairListPacket();
                foreach (var id in db.Lists["2"].Children)
                {
                    var l = db.Lists[id];
                    packet.Items.Add(new IDNamePair { ID = l.ID, Name = l.Name, Desc = l.Group, Type = "List" });
                }
                Reply(rp.MainType, MobileDataPackage.RequestType.GetSystemLists, true, "", packet.SerializeSelf().Bytes);
            }

            /// <summary>The sub type names the list: the chart templates, the user's watchlists or the easy scans.</summary>
            void UserItems(RequestPacket rp)
            {
                IEnumerable<IDNamePair> items;
                switch ((MobileDataPackage.UserItemTypeEnum)rp.SubType)
                {
                    case MobileDataPackage.UserItemTypeEnum.ChartTemplates:
                        items = db.Templates.Select(t => new IDNamePair { ID = t.Value, Name = t.Key });
                        break;
                    case MobileDataPackage.UserItemTypeEnum.WatchLists:
                        items = user.WatchLists.Select(w => new IDNamePair { ID = w.ID, Name = w.Name });
                        break;
                    case MobileDataPackage.UserItemTypeEnum.UserScans:
                        items = db.Scans.Select(s => new IDNamePair { ID = s.ID, Name = s.Name });
                        break;
                    default:
                        Reply(rp.MainType, (MobileDataPackage.RequestType)rp.SubType, false, "Unknown list.", null);
                        return;
                }
                var packet = new IDNamePairListPacket();
                packet.Items.AddRange(items);
                Reply(rp.MainType, (MobileDataPackage.RequestType)rp.SubType, true, "", packet.SerializeSelf().Bytes);
            }

            void Accounts(RequestPacket rp)
            {
                var packet = new BrokerageAccountPacket();
                // Every account read from accounts.json is listed for whichever user is signed in,
                // and no account is tied to a user here, whereas a broker lists only the accounts
                // that belong to the customer.
                foreach (var a in db.Accounts)
                    packet.Accounts.Add(new BrokerageAccount { ID = a.ID, Name = a.Name, isSimulated = a.Simulated });
                Reply(rp.MainType, MobileDataPackage.RequestType.GetAccounts, true, "", packet.SerializeSelf().Bytes);
            }

            void Orders(RequestPacket rp)
            {
                var filter = AccountFilter.Deserialize(rp.Data);
                if (db.Account(filter.AccountID) == null)
                {
                    Reply(rp.MainType, MobileDataPackage.RequestType.GetOrders, false, "Unknown account.", null);
                    return;
                }
                user.Orders.TryGetValue(filter.AccountID, out var orders);
                Reply(rp.MainType, MobileDataPackage.RequestType.GetOrders, true, "",
                    BrokerOrderSerialize.SerializeList(filter, orders ?? new List<Order>()));
            }

            /// <summary>A known account and symbol and a positive quantity (and a limit order's positive limit price) are stored with a new server order id and the status Submitted; anything else is refused with a message. The reply carries the order either way.</summary>
            void PlaceOrder(RequestPacket rp)
            {
                var order = BrokerOrderSerialize.Deserialize(rp.Data);
                string refusal = null;
                if (db.Account(order.AccountID) == null) refusal = "Unknown account.";
                else if (!db.Symbols.ContainsKey(order.BFCID)) refusal = "Unknown symbol.";
                else if (order.Quantity <= 0) refusal = "The quantity must be positive.";
                else if (order.OrdrType == RALNELOR.Mobile.Interfaces.IOrder.OrderTypeEnum.Limit && order.LimitPrice <= 0) refusal = "A limit order needs a limit price.";
                if (refusal == null)
                {
                    order.OrderID = db.NextOrderID();
                    order.ContactID = user.Cid;
                    order.Symbol = db.Symbols[order.BFCID].Symbol;
                    order.Status = RALNELOR.Mobile.Interfaces.IOrder.StatusType.Submitted;
                    order.LastStatusDate = DateTime.Now;
                    if (!user.Orders.TryGetValue(order.AccountID, out var list))
                        user.Orders[order.AccountID] = list = new List<Order>();
                    list.Add(order);
                }
                Reply(rp.MainType, MobileDataPackage.RequestType.PlaceOrder, refusal == null, refusal ?? "", BrokerOrderSerialize.Serialize(order));
            }
        }
    }
}
