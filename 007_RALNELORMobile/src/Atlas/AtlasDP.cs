using System;
using System.IO;
using System.Net.Sockets;
using System.Threading;

namespace RALNELOR.Mobile.Atlas
{
    /// <summary>
    /// The frame every packet travels in: main type (1 byte), sub type (1 byte),
    /// data length (Int32, little-endian), data.
    /// </summary>
    public class AtlasDP
    {
        public byte MainType;
        public byte SubType;
        public byte[] Data = new byte[0];
        public eSecurityLvl SecurityLvl = eSecurityLvl.eNone;

        public AtlasDP()
        {
        }

        public AtlasDP(byte main, byte sub)
        {
            MainType = main;
            SubType = sub;
        }

        public byte[] SendArray()
        {
            using (MemoryStream ms = new MemoryStream())
            {
                using (BinaryWriter w = new BinaryWriter(ms))
                {
                    w.Write(MainType);
                    w.Write(SubType);
                    w.Write(Data.Length);
                    w.Write(Data);
                    return ms.ToArray();
                }
            }
        }

        public void fromBytes(byte[] bytes)
        {
            using (BinaryReader r = new BinaryReader(new MemoryStream(bytes)))
            {
                Read(r);
            }
        }

        void Read(BinaryReader r)
        {
            MainType = r.ReadByte();
            SubType = r.ReadByte();
            int len = r.ReadInt32();
            Data = r.ReadBytes(len);
            if (Data.Length < len)
            {
                throw new EndOfStreamException();
            }
        }

        /// <summary>
        /// Reads frames from the socket on a background thread and hands each to the socket;
        /// calls onDisconnect when the stream ends or fails.
        /// </summary>
        internal void StartRead(AtlasSocket owner, Socket sock)
        {
            Thread t = new Thread(() =>
            {
                try
                {
                    using (BinaryReader r = new BinaryReader(new NetworkStream(sock, false)))
                    {
                        while (true)
                        {
                            AtlasDP dp = new AtlasDP();
                            dp.Read(r);
                            owner.HandleDataPackage(dp);
                        }
                    }
                }
                catch (Exception)
                {
                }
                owner.onDisconnect();
            });
            t.IsBackground = true;
            t.Start();
        }

        public enum eSecurityLvl
        {
            eNone = 0,
            eSmall = 1,
            eSecure = 2,
        }

        /// <summary>
        /// Sub types of main type 0, beside 0 (SendPing) and 1 (SendPingReply).
        /// </summary>
        public enum eAtlasServerMessage : byte
        {
            Redirect = 2,
            ServerStatusRequest = 3,
            PingRequest = 4,
            ServerStatusReply = 5,
        }
    }
}
