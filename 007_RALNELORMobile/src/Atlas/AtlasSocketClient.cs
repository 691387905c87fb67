/*
 * Runs the app's connection to one host and port. StartAndStayConnected calls Connect on a worker
 * task, and the socket then reports each status change through ConnectStatusChanged. On Connected
 * it opens the secure channel. On Encrypted it sends an AuthPacket built from UserAuth.Current and
 * only then tells listeners it is Connected. Any other status is passed to listeners, and another
 * Connect is scheduled. Incoming frames go to the ClientPacketHandler with this client as the
 * reply sender, and outgoing MobileDataPackages are wrapped into AtlasDP frames.
 */
using System;
using System.Threading.Tasks;
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.Massive;
using RALNELOR.Mobile.Massive.Socket.Packets;

namespace RALNELOR.Mobile.Atlas
{
    /// <summary>
    /// The app's socket: connects, opens the secure channel, logs in with UserAuth.Current and
    /// hands every packet to the ClientPacketHandler; connects again after a disconnect.
    /// </summary>
    public class AtlasSocketClient : AtlasSocket, IPacketSender
    {
        const int RECONNECT_DELAY_MS = 1000;
        readonly ClientPacketHandler _handler;
        readonly int _timeoutMS;
        readonly string _host;
        readonly int _port;
        /// <summary>
        /// Holds the status last passed to listeners, not the raw socket status. Report reads it to
        /// supply the previous value.
        /// </summary>
        eConnectedStatus _status = eConnectedStatus.Disconnected;

        public event Action<eConnectedStatus, eConnectedStatus> OnConnectStatusChanged;

        public AtlasSocketClient(ILog log, ClientPacketHandler handler, int timeoutMS, string host, int port)
        {
            _log = log;
            _handler = handler;
            _timeoutMS = timeoutMS;
            _host = host;
            _port = port;
        }

        public void StartAndStayConnected()
        {
            Task.Run(() => Connect(_host, _port, _timeoutMS));
        }

        public override void ConnectStatusChanged(eConnectedStatus aStatus)
        {
            switch (aStatus)
            {
                case eConnectedStatus.Connected:
                    OpenSecureChannel(eSecureKey.Data);
                    break;
                case eConnectedStatus.Encrypted:
                    UserAuth ua = UserAuth.Current;
                    // allowSmallKey is false, so the login is only sent under the full secure key.
                    SendSecure(new AuthPacket(ua.cid.ToString(), ua.authToken), false);
                    // The raw Connected status is never reported. Listeners see Connected only
                    // after the auth packet has been sent.
                    Report(eConnectedStatus.Connected);
                    break;
                default:
                    Report(aStatus);
                    // Covers every status besides Connected and Encrypted. Each one schedules a
                    // fresh Connect after 1000 ms, so a failed attempt keeps retrying once a
                    // second.
                    Task.Delay(RECONNECT_DELAY_MS).ContinueWith(t => Connect(_host, _port, _timeoutMS));
                    break;
            }
        }

        void Report(eConnectedStatus status)
        {
            eConnectedStatus old = _status;
            _status = status;
            // Listeners get the new status first and the old one second.
            OnConnectStatusChanged?.Invoke(status, old);
        }

        protected override void DataPackageIn(AtlasDP DP)
        {
            _handler.Handle(DP.MainType, DP.SubType, DP.Data, this);
        }

        public void Send(MobileDataPackage packet)
        {
            SendData(ToDP(packet.SerializeSelf()));
        }

        public void SendSecure(MobileDataPackage packet, bool allowSmallKey)
        {
            SendDataSecure(ToDP(packet.SerializeSelf()), allowSmallKey);
        }

        static AtlasDP ToDP(PacketBytes pb)
        {
            AtlasDP dp = new AtlasDP(pb.MainType, pb.SubType);
            // The frame's Data takes the serialized byte array itself, not a copy.
            dp.Data = pb.Bytes;
            return dp;
        }
    }
}
