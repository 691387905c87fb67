/*
 * Implements the client side of a framed TCP protocol: Connect opens an asynchronous socket and
 * hands it to a new AtlasDP reader. HandleDataPackage dispatches each package it is given: it
 * answers pings, routes main type 0 server messages, unwraps main type 254 secure envelopes and
 * passes everything else to the abstract DataPackageIn. OpenSecureChannel sends a prepared
 * handshake pack. FinishHandshake then RSA-decrypts the reply into an AES shared key, an HMAC key
 * and an optional small AES key. After that, the SendDataSecure variants wrap a package in a
 * timestamped header and AES-encrypt it, and on the full path they also append an RSA-encrypted
 * HMAC-SHA1; the Process methods undo those steps and feed the inner package back into
 * HandleDataPackage. Keys and the last accepted timestamp belong to the instance and are cleared
 * by onDisconnect.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using System.IO;
using RALNELOR.Mobile.Massive;
using System.Security.Cryptography;

namespace RALNELOR.Mobile.Atlas
{
    /// <summary>
    /// Subclasses supply DataPackageIn and may override ServerDataPackageIn and
    /// ConnectStatusChanged; each call to Connect replaces the instance's socket.
    /// </summary>
    public abstract class AtlasSocket
    {
        /// <summary>
        /// Replaced on every Connect call; Disconnect, SendData and the socket callbacks all use
        /// whichever socket is current.
        /// </summary>
        Socket sock;
        /// <summary>
        /// Created fresh on each successful connect and started with StartRead on this instance and
        /// the socket.
        /// </summary>
        AtlasDP inComingDP;

        /// <summary>
        /// Marks handshake and secure envelope packages: HandleDataPackage sends these to
        /// HandleSpecialDP, and every secure send wraps its payload in a package of this main type.
        /// </summary>
        const byte SpecialMainType = 254;
        /// <summary>
        /// Guards onDisconnect so the key reset and the Disconnected notification run once, even
        /// when send and receive failures report together.
        /// </summary>
        readonly object _lock = new object();

        /// <summary>
        /// Set once onDisconnect has finished; cleared in onConnected so a later connection can
        /// report its own disconnect.
        /// </summary>
        bool mIsShutdown = false;
        protected ILog _log;
        #region Crypt stuff

        /// <summary>
        /// Local RSA key pair; its private half decrypts the handshake reply and the signature hash
        /// on incoming full-secure packages. Set by CreateKey, KeyComplete or OpenSecureChannel.
        /// </summary>
        RSACrypt.RSAKey mMyRSAKey = null;
        bool mKeyCreateStarted = false;
        /// <summary>
        /// Remote public key in string form, used by SignData to encrypt the HMAC on outgoing
        /// full-secure packages; set from the login pack in OpenSecureChannel.
        /// </summary>
        string RemoteRSAPublicKey = "";
        /// <summary>
        /// AES key from the handshake reply; while it is non-null, IsSecureChannel returns true and
        /// the full-secure send methods do not throw.
        /// </summary>
        AESCrypt.AESKey SharedKey = null;
        /// <summary>
        /// Set only when the handshake reply carries a trailing true flag; while it is null, the
        /// AllowSmallKey overloads fall back to the full path.
        /// </summary>
        AESCrypt.AESKey SmallSharedKey = null;

        /// <summary>
        /// HMAC-SHA1 key read from the handshake reply, used both to sign outgoing and to verify
        /// incoming full-secure data.
        /// </summary>
        string HashKey = null;
        bool mConnectionComplete = false;
        /// <summary>
        /// Send time of the newest accepted secure packet; VerifyHeader rejects anything older.
        /// Tick 0 lets the first packet pass, and onDisconnect resets the value to tick 0.
        /// </summary>
        DateTime mLastPacketReceiveTime = new DateTime(0);

        protected AtlasSocket()
        {
        }

        /// <summary>
        /// Static, so it is shared by all instances; keyed by eSecureKey.
        /// </summary>
        static Dictionary<eSecureKey, AtlasDP> mPreMadeSecurePacks = new Dictionary<eSecureKey, AtlasDP>();
        /// <summary>
        /// XML-encoded RSA public keys, one per named eSecureKey value, returned by GetSecureKey
        /// unless the environment override is set.
        /// </summary>
        private const string OrderingServerPublicKey = "<RSAKeyValue><Modulus>hzJydXgi5L8+70Z/3Ieshe4jfKH/Ouvj2q+F36EhCQ/aOiiN/N2ZhjnxcYNJrTtshNoepY4rHdAIqqEcyn7gzqzvq0igTmZxyER7eX8+/sLuq8iwWjCDWvD/O4/P5dSVnZwohDIsXXtXCXyrl0ZeGoONlzIxCcwI0do8c/elOe6tjd63hwlnHbQd+0dIoXMhouy0mBiJsF/x5ca/EJdok6cTLVa6zd1uBqrffMUf3VDfIuFQ3q19cYsktFrKKDvG/I4ntMkFlMlm0WVUFdoBmOD07UszqzD58IN1Zz+BRBVPSNeW5uIltsYHlBDoT2egOxDEUdc6Ow3VtiPvic29AeipgoAAz+9WvTV2o5erLuvIdOmLRN9HnAiNFbaff6+TqDRL9xmqBAonJsq97sXAk/FvRGUe42YqqgOkk/xVczm0PUHM0QVKyqZcPI2AOoMLa0Mgvjhb1+jle2udmhbmBLgRmRGdrweTuWGbZAAQIvo54giS5D3IUy3JMRUpyXk/</Modulus><Exponent>AAEAAQ==</Exponent></RSAKeyValue>";
        private const string TestRemoteRSAPublicKey ="<RSAKeyValue><Modulus>YxtQg4ZPP3lcMiCeQgR0aYeO4yjfNGtyd2l6nWuEGyRTSH3Wz8QwS6L9zkO4r2UIV7+CEzKAwwvurum31K6nwWwqBVI9eYbCCLPiQC++pgb2iaPVXYJcDbpa5BhCzvGyI6AzAhh1ijDvz+NFxLSJe3t4MQznCar7G2eC8a4xt/gOXx+KbgUtdtiaFTU8oyMMd9I83K3D0QPWsOq513FMMPMG/YKYfX6568jqcJuXf5CRITyghNuc2UqrVgxR1rGRKkiOHpVdv4D38PkQp5eU+Ac+dfgCx9+Ebul1599QQOa6mllKFfmkEk64QYHbYwEns9seJqA19pePixtmsaKE67asdASS5Dm4HhxEUC+1qAcJj1bxiRV2nOaD6iiQZ9b1IM4nbvH7Ucq2kbUH30j7k/9S/lTjL/Co5Yq/NxDTIPVROQxZ2xnAjnWnm2/MEG71aAuZDPqNjAP5c5TEBRMhPTv/GT/v7DsIvWsm90ovGcZ9gKYMzi+3I0+fPIqDSZTl</Modulus><Exponent>AAEAAQ==</Exponent></RSAKeyValue>";
        private const string LoginServerPublicKey = "<RSAKeyValue><Modulus>hzJydXgi5L8+70Z/3Ieshe4jfKH/Ouvj2q+F36EhCQ/aOiiN/N2ZhjnxcYNJrTtshNoepY4rHdAIqqEcyn7gzqzvq0igTmZxyER7eX8+/sLuq8iwWjCDWvD/O4/P5dSVnZwohDIsXXtXCXyrl0ZeGoONlzIxCcwI0do8c/elOe6tjd63hwlnHbQd+0dIoXMhouy0mBiJsF/x5ca/EJdok6cTLVa6zd1uBqrffMUf3VDfIuFQ3q19cYsktFrKKDvG/I4ntMkFlMlm0WVUFdoBmOD07UszqzD58IN1Zz+BRBVPSNeW5uIltsYHlBDoT2egOxDEUdc6Ow3VtiPvic29AeipgoAAz+9WvTV2o5erLuvIdOmLRN9HnAiNFbaff6+TqDRL9xmqBAonJsq97sXAk/FvRGUe42YqqgOkk/xVczm0PUHM0QVKyqZcPI2AOoMLa0Mgvjhb1+jle2udmhbmBLgRmRGdrweTuWGbZAAQIvo54giS5D3IUy3JMRUpyXk/</Modulus><Exponent>AAEAAQ==</Exponent></RSAKeyValue>";
        private const string TradeServerPublicKey = "<RSAKeyValue><Modulus>hzJydXgi5L8+70Z/3Ieshe4jfKH/Ouvj2q+F36EhCQ/aOiiN/N2ZhjnxcYNJrTtshNoepY4rHdAIqqEcyn7gzqzvq0igTmZxyER7eX8+/sLuq8iwWjCDWvD/O4/P5dSVnZwohDIsXXtXCXyrl0ZeGoONlzIxCcwI0do8c/elOe6tjd63hwlnHbQd+0dIoXMhouy0mBiJsF/x5ca/EJdok6cTLVa6zd1uBqrffMUf3VDfIuFQ3q19cYsktFrKKDvG/I4ntMkFlMlm0WVUFdoBmOD07UszqzD58IN1Zz+BRBVPSNeW5uIltsYHlBDoT2egOxDEUdc6Ow3VtiPvic29AeipgoAAz+9WvTV2o5erLuvIdOmLRN9HnAiNFbaff6+TqDRL9xmqBAonJsq97sXAk/FvRGUe42YqqgOkk/xVczm0PUHM0QVKyqZcPI2AOoMLa0Mgvjhb1+jle2udmhbmBLgRmRGdrweTuWGbZAAQIvo54giS5D3IUy3JMRUpyXk/</Modulus><Exponent>AAEAAQ==</Exponent></RSAKeyValue>";
        private const string DataServerPublicKey = "<RSAKeyValue><Modulus>hzJydXgi5L8+70Z/3Ieshe4jfKH/Ouvj2q+F36EhCQ/aOiiN/N2ZhjnxcYNJrTtshNoepY4rHdAIqqEcyn7gzqzvq0igTmZxyER7eX8+/sLuq8iwWjCDWvD/O4/P5dSVnZwohDIsXXtXCXyrl0ZeGoONlzIxCcwI0do8c/elOe6tjd63hwlnHbQd+0dIoXMhouy0mBiJsF/x5ca/EJdok6cTLVa6zd1uBqrffMUf3VDfIuFQ3q19cYsktFrKKDvG/I4ntMkFlMlm0WVUFdoBmOD07UszqzD58IN1Zz+BRBVPSNeW5uIltsYHlBDoT2egOxDEUdc6Ow3VtiPvic29AeipgoAAz+9WvTV2o5erLuvIdOmLRN9HnAiNFbaff6+TqDRL9xmqBAonJsq97sXAk/FvRGUe42YqqgOkk/xVczm0PUHM0QVKyqZcPI2AOoMLa0Mgvjhb1+jle2udmhbmBLgRmRGdrweTuWGbZAAQIvo54giS5D3IUy3JMRUpyXk/</Modulus><Exponent>AAEAAQ==</Exponent></RSAKeyValue>";
        private const string Data2ServerPublicKey = "<RSAKeyValue><Modulus>hzJydXgi5L8+70Z/3Ieshe4jfKH/Ouvj2q+F36EhCQ/aOiiN/N2ZhjnxcYNJrTtshNoepY4rHdAIqqEcyn7gzqzvq0igTmZxyER7eX8+/sLuq8iwWjCDWvD/O4/P5dSVnZwohDIsXXtXCXyrl0ZeGoONlzIxCcwI0do8c/elOe6tjd63hwlnHbQd+0dIoXMhouy0mBiJsF/x5ca/EJdok6cTLVa6zd1uBqrffMUf3VDfIuFQ3q19cYsktFrKKDvG/I4ntMkFlMlm0WVUFdoBmOD07UszqzD58IN1Zz+BRBVPSNeW5uIltsYHlBDoT2egOxDEUdc6Ow3VtiPvic29AeipgoAAz+9WvTV2o5erLuvIdOmLRN9HnAiNFbaff6+TqDRL9xmqBAonJsq97sXAk/FvRGUe42YqqgOkk/xVczm0PUHM0QVKyqZcPI2AOoMLa0Mgvjhb1+jle2udmhbmBLgRmRGdrweTuWGbZAAQIvo54giS5D3IUy3JMRUpyXk/</Modulus><Exponent>AAEAAQ==</Exponent></RSAKeyValue>";
        #endregion

        #region Connect/ Disconnect

        /// <summary>
        /// Starts an asynchronous IPv4 TCP connect and blocks the caller for up to timeoutMS. If
        /// the wait times out, the socket is closed and no status is reported here; any outcome
        /// then comes through onConnected. Exceptions thrown while starting the connect report
        /// ConnectFailed directly.
        /// </summary>
        public void Connect(string IP, int Port, int timeoutMS)
        {
            try
            {
                sock = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
                IAsyncResult result = sock.BeginConnect(IP, Port, new AsyncCallback(onConnected), null);

                // WaitOne returns false when timeoutMS elapses before the connect operation
                // signals its wait handle.
                if (!result.AsyncWaitHandle.WaitOne(timeoutMS, true))
                {
                    sock.Close();
                }
            }
            catch (Exception)
            {
                onConnectStatusChanged(eConnectedStatus.ConnectFailed);
            }

        }
        /// <summary>
        /// Shuts down only the sending direction, so the remote side sees end of stream. The local
        /// key reset is done by onDisconnect, which this method does not call. Does nothing when
        /// there is no socket or it is not connected.
        /// </summary>
        protected internal void Disconnect()
        {
            if (sock != null && sock.Connected)
            {
                sock.Shutdown(SocketShutdown.Send);
            }
        }
        /// <summary>
        /// Callback of BeginConnect. The shutdown flag is cleared and reading is started before
        /// Connected is reported, so a subclass reacting to Connected already has a running reader.
        /// When EndConnect throws, the connect attempt is reported as ConnectFailed.
        /// </summary>
        void onConnected(IAsyncResult ar)
        {
            try
            {
                sock.EndConnect(ar);
                mIsShutdown = false;
                inComingDP = new AtlasDP();
                inComingDP.StartRead(this, sock);
                onConnectStatusChanged(eConnectedStatus.Connected);
            }
            catch (Exception)
            {
                onConnectStatusChanged(eConnectedStatus.ConnectFailed);
            }
        }

        /// <summary>
        /// The unlocked test skips the lock when shutdown is already done, and the second test
        /// inside the lock stops a caller that was waiting. The method clears all session keys and
        /// the replay timestamp, so a later connection must redo the handshake before any secure
        /// send. It then reports Disconnected. If the subclass handler throws, the exception is
        /// swallowed and mIsShutdown stays false.
        /// </summary>
        internal void onDisconnect()
        {
            if (mIsShutdown)
            {
                return;
            }

            lock (_lock)
            {
                try
                {
                    if (mIsShutdown)
                    {
                        return;
                    }

                    SharedKey = null;
                    SmallSharedKey = null;
                    HashKey = null;
                    mLastPacketReceiveTime = new DateTime(0);
                    onConnectStatusChanged(eConnectedStatus.Disconnected);
                    mIsShutdown = true;
                }
                catch (Exception)
                {
                }
            }
        }
        #endregion

        #region Send
        /// <summary>
        /// Serializes the package with SendArray and starts an asynchronous send; onSendComplete
        /// finishes it. Only SocketException is turned into onDisconnect here; other exceptions,
        /// such as a null socket before Connect, reach the caller.
        /// </summary>
        public void SendData(AtlasDP DP)
        {
            try
            {
                byte[] b = DP.SendArray();
                sock.BeginSend(b, 0, b.Length, 0, new AsyncCallback(onSendComplete), null);
            }
            catch (SocketException)
            {
                onDisconnect();
            }

        }
        /// <summary>
        /// Any failure while finishing the send, including a closed socket, is treated as a lost
        /// connection.
        /// </summary>
        void onSendComplete(IAsyncResult ar)
        {
            try
            {
                sock.EndSend(ar);
            }
            catch (Exception)
            {
                onDisconnect();
            }
        }
        #endregion

        /// <summary>
        /// Receives main type 0 packages whose subtype is none of the four named in
        /// HandleDataPackage; the default implementation does nothing.
        /// </summary>
        protected virtual void ServerDataPackageIn(AtlasDP DP)
        {
            //virtual
        }
        void onConnectStatusChanged(eConnectedStatus aStatus)
        {
            ConnectStatusChanged(aStatus);
        }
        /// <summary>
        /// Called with each status change: Connected and ConnectFailed from the connect path,
        /// Disconnected from onDisconnect, and Encrypted after a finished handshake.
        /// </summary>
        public virtual void ConnectStatusChanged(eConnectedStatus aStatus)
        {
            //Overridable
        }

        #region RawDataManipulation
        /// <summary>
        /// Internal DataPackage manipulation. Server messages and secure packages are handled here,
        /// everything else is passed on to DataPackageIn.
        /// </summary>
        /// <param name="DP"></param>
        internal void HandleDataPackage(AtlasDP DP)
        {
            // Main type 0 is the server message channel. A copy with the same subtype and Data is
            // built for ServerDataPackageIn. Redirect, ServerStatusRequest and ServerStatusReply
            // are accepted and dropped, and only PingRequest gets an answer.
            if (DP.MainType == 0)
            {
                AtlasDP dp = new AtlasDP(0, DP.SubType);
                dp.Data = DP.Data;
                switch (DP.SubType)
                {
                    case (byte)AtlasDP.eAtlasServerMessage.Redirect:
                        break;
                    case (byte)AtlasDP.eAtlasServerMessage.ServerStatusRequest:
                        break;
                    case (byte)AtlasDP.eAtlasServerMessage.PingRequest:
                        SendPingReply(DP);
                        break;
                    case (byte)AtlasDP.eAtlasServerMessage.ServerStatusReply:
                        break;
                    default:
                        ServerDataPackageIn(dp);
                        break;
                }
            }
            else if (DP.MainType == SpecialMainType)
            {
                HandleSpecialDP(DP);
            }
            else //Ok now the rest
            {
                // Main type 250 is dropped here and never reaches DataPackageIn. Every other type
                // goes to the subclass, including packages unwrapped from secure envelopes.
                if (DP.MainType != 250)
                {
                    DataPackageIn(DP);
                }
            }
        }
        /// <summary>
        /// Implemented by subclasses for application packages. Packages that arrived inside a
        /// secure envelope carry SecurityLvl eSmall or eSecure, so the handler can tell how they
        /// were protected.
        /// </summary>
        protected abstract void DataPackageIn(AtlasDP DP);

        /// <summary>
        /// Answers with an empty main type 0, subtype 1 package; nothing from the incoming ping is
        /// echoed.
        /// </summary>
        private void SendPingReply(AtlasDP DP)
        {
            AtlasDP dp = new AtlasDP(0, 1);
            SendData(dp);
        }

        
        /// <summary>
        /// Sends an empty main type 0, subtype 0 package.
        /// </summary>
        public void SendPing()
        {
            AtlasDP dp = new AtlasDP(0, 0);
            SendData(dp);
        }
        #endregion
        #region RSA stuff
        /// <summary>
        /// Generates a new local RSA key pair synchronously, replacing any key set earlier,
        /// including one installed by OpenSecureChannel.
        /// </summary>
        public void CreateKey()
        {
            RSACrypt key = new RSACrypt(RSACrypt.LOCAL_KEY_SIZE);
            mMyRSAKey = key.GenerateKey(RSACrypt.LOCAL_KEY_SIZE);
        }
        void KeyComplete(RSACrypt.RSAKey aKey)
        {
            mMyRSAKey = aKey;
        }
        #endregion
        #region Key Exchange
        /// <summary>
        /// Routes main type 254 packages by subtype. All other subtypes are ignored, including
        /// eHandshake and the pooled and stream values. The MainType test repeats the caller's
        /// test, so a call with any other main type does nothing.
        /// </summary>
        void HandleSpecialDP(AtlasDP dp)
        {
            if (dp.MainType == SpecialMainType)
            {
                switch (dp.SubType)
                {
                    case (byte)eMsgType.eHandshakeReturn:
                        {
                            FinishHandshake(dp);
                            break;
                        }
                    case (byte)eMsgType.eEncryptedAndSignedData:
                        {
                            ProcessEncryptedAndSignedData(dp);
                            break;
                        }
                    case (byte)eMsgType.eEncryptedAndSignedAndZippedData:
                        {
                            ProcessEncryptedAndSignedAndZippedData(dp);
                            break;
                        }
                    case (byte)eMsgType.eEncryptedAndSignedDataSmall:
                        {
                            ProcessEncryptedAndSignedDataSmall(dp);
                            break;
                        }
                    case (byte)eMsgType.eEncryptedAndSignedAndZippedDataSmall:
                        {
                            ProcessEncryptedAndSignedAndZippedDataSmall(dp);
                            break;
                        }
                    default:
                        {
                            break;
                        }
                }
            }
        }
        #region Secure Sending
        /// <summary>
        /// Light path: the header, a length prefix and the serialized package are AES-encrypted
        /// with SmallSharedKey, with no HMAC or RSA step. Falls back to the full SendDataSecure
        /// when the caller disallows the small key or the handshake supplied none.
        /// </summary>
        protected void SendDataSecure(AtlasDP dp, bool AllowSmallKey)
        {
            if (!AllowSmallKey || (SmallSharedKey == null))
            {
                SendDataSecure(dp);
                return;
            }
            AtlasDP sp = new AtlasDP(SpecialMainType, (byte)eMsgType.eEncryptedAndSignedDataSmall);
            _log.Info("Send Secure -> " + (dp.MainType));
            using (MemoryStream ms = new MemoryStream())
            {
                using (BinaryWriter w = new BinaryWriter(ms))
                {
                    // Plaintext layout is 1 version byte, 8 tick bytes, a 4-byte length, then the
                    // package bytes; a 20-byte package gives 9 + 4 + 20 = 33 bytes before AES.
                    w.Write(MakePacketHeader());
                    var bytes = dp.SendArray();
                    w.Write(bytes.Length);
                    w.Write(bytes);
                    // Encryption runs inside the writer's using block; ms.ToArray already holds
                    // all written bytes because BinaryWriter passes each write straight to the
                    // MemoryStream.
                    sp.Data = AESCrypt.Encrypt(ms.ToArray(), SmallSharedKey);
                }
            }
            SendData(sp);
        }
        /// <summary>
        /// Same as the small SendDataSecure, except that the serialized package is gzip-compressed
        /// first and the result is sent as eEncryptedAndSignedAndZippedDataSmall; the length prefix
        /// counts compressed bytes.
        /// </summary>
        protected void SendDataSecureAndZip(AtlasDP dp, bool AllowSmallKey)
        {
            if (!AllowSmallKey || (SmallSharedKey == null))
            {
                SendDataSecureAndZip(dp);
                return;
            }
            _log.Info("Send Secure Zip-> " + (dp.MainType));
            AtlasDP sp = new AtlasDP(SpecialMainType, (byte)eMsgType.eEncryptedAndSignedAndZippedDataSmall);

            using (MemoryStream ms = new MemoryStream())
            {
                using (BinaryWriter w = new BinaryWriter(ms))
                {
                    using (MemoryStream ms2 = ZipToMS(dp.SendArray()))
                    {
                        w.Write(MakePacketHeader());
                        var bytes = ms2.ToArray();
                        w.Write(bytes.Length);
                        w.Write(bytes);
                        sp.Data = AESCrypt.Encrypt(ms.ToArray(), SmallSharedKey);
                    }
                }
            }
            SendData(sp);
        }
        /// <summary>
        /// Full path: builds the same header, length and package plaintext, AES-encrypts it with
        /// SharedKey, and SignData then appends an RSA-encrypted HMAC-SHA1 of the ciphertext.
        /// Throws before anything is sent if no handshake has set SharedKey; HashKey is set in the
        /// same FinishHandshake call.
        /// </summary>
        protected void SendDataSecure(AtlasDP dp)
        {
            _log.Info("Send Secure -> " + (dp.MainType));

            if (SharedKey == null)
            {
                throw new Exception("Attempted to send secure data before handshake");
            }

            AtlasDP sp = new AtlasDP(SpecialMainType, (byte)eMsgType.eEncryptedAndSignedData);
            using (MemoryStream ms = new MemoryStream())
            {
                using (BinaryWriter w = new BinaryWriter(ms))
                {
                    w.Write(MakePacketHeader());
                    var bytes = dp.SendArray();
                    w.Write(bytes.Length);
                    w.Write(bytes);
                    sp.Data = SignData(AESCrypt.Encrypt(ms.ToArray(), SharedKey), HashKey, RemoteRSAPublicKey);
                }
            }

            SendData(sp);
        }
        /// <summary>
        /// Zipped form of the full path: the package is gzip-compressed before the header and
        /// length are added, and the result is encrypted and signed as in SendDataSecure.
        /// </summary>
        protected void SendDataSecureAndZip(AtlasDP dp)
        {
            _log.Info("Send Secure Zip-> " + (dp.MainType));
            if (SharedKey == null)
            {
                throw new Exception("Attempted to send secure data before handshake");
            }

            AtlasDP sp = new AtlasDP(SpecialMainType, (byte)eMsgType.eEncryptedAndSignedAndZippedData);
            using (MemoryStream ms = new MemoryStream())
            {
                using (BinaryWriter w = new BinaryWriter(ms))
                {
                    using (MemoryStream ms2 = ZipToMS(dp.SendArray()))
                    {
                        w.Write(MakePacketHeader());
                        var bytes = ms2.ToArray();
                        w.Write(bytes.Length);
                        w.Write(bytes);
                        sp.Data = SignData(AESCrypt.Encrypt(ms.ToArray(), SharedKey), HashKey, RemoteRSAPublicKey);
                    }
                }
            }

            SendData(sp);
        }

        #endregion
        #region Secure Reciving
        /// <summary>
        /// Reverses the small send: it decrypts with SmallSharedKey, reads the 9-byte header, and
        /// accepts the package only if its timestamp is not older than the last accepted one. The
        /// inner package is marked eSmall and passed through HandleDataPackage again. A wrong key,
        /// truncated data or any other exception drops the packet silently.
        /// </summary>
        void ProcessEncryptedAndSignedDataSmall(AtlasDP Dp)
        {
            try
            {
                byte[] bytes = AESCrypt.Decrypt(Dp.Data, SmallSharedKey);
                using (MemoryStream ms = new MemoryStream(bytes))
                {
                    using (BinaryReader w = new BinaryReader(ms))
                    {
                        PacketHeader ph = ReadHeader(w);
                        if (VerifyHeader(ph))
                        {
                            AtlasDP sdp = new AtlasDP();
                            sdp.fromBytes(w.ReadBytes(w.ReadInt32()));
                            sdp.SecurityLvl = AtlasDP.eSecurityLvl.eSmall;
                            HandleDataPackage(sdp);
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }
        /// <summary>
        /// Works like ProcessEncryptedAndSignedDataSmall, with one extra step: the length-prefixed
        /// bytes are unzipped before the package is parsed.
        /// </summary>
        void ProcessEncryptedAndSignedAndZippedDataSmall(AtlasDP Dp)
        {
            try
            {
                byte[] bytes = AESCrypt.Decrypt(Dp.Data, SmallSharedKey);

                using (MemoryStream ms = new MemoryStream(bytes))
                {
                    using (BinaryReader w = new BinaryReader(ms))
                    {
                        PacketHeader ph = ReadHeader(w);
                        if (VerifyHeader(ph))
                        {
                            AtlasDP sdp = new AtlasDP();

                            using (MemoryStream ms2 = Zipper.UnzipToMS(w.ReadBytes(w.ReadInt32())))
                            {
                                sdp.fromBytes(ms2.ToArray());
                                sdp.SecurityLvl = AtlasDP.eSecurityLvl.eSmall;
                                HandleDataPackage(sdp);
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }
        /// <summary>
        /// VerifySigning decrypts the attached hash with the local private key and compares it with
        /// a fresh HMAC of the ciphertext. Only on a match is the ciphertext AES-decrypted with
        /// SharedKey. After the header check, the package is marked eSecure and dispatched again.
        /// Mismatches and exceptions are dropped without notice.
        /// </summary>
        void ProcessEncryptedAndSignedData(AtlasDP Dp)
        {
            try
            {
                var ret = VerifySigning(Dp.Data, HashKey, mMyRSAKey);
                if (ret.success)
                {
                    var d = AESCrypt.Decrypt(ret.data, SharedKey);
                    using (MemoryStream ms = new MemoryStream(d))
                    {
                        using (BinaryReader w = new BinaryReader(ms))
                        {
                            PacketHeader ph = ReadHeader(w);
                            if (VerifyHeader(ph))
                            {
                                AtlasDP sdp = new AtlasDP();
                                sdp.fromBytes(w.ReadBytes(w.ReadInt32()));
                                sdp.SecurityLvl = AtlasDP.eSecurityLvl.eSecure;
                                HandleDataPackage(sdp);
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }
        /// <summary>
        /// Full-path receive with decompression: verify the signature, decrypt, check the header,
        /// unzip the length-prefixed payload, then dispatch again as eSecure.
        /// </summary>
        void ProcessEncryptedAndSignedAndZippedData(AtlasDP Dp)
        {
            try
            {
                var ret = VerifySigning(Dp.Data, HashKey, mMyRSAKey);
                if (ret.success)
                {
                    var d = AESCrypt.Decrypt(ret.data, SharedKey);
                    using (MemoryStream ms = new MemoryStream(d))
                    {
                        using (BinaryReader w = new BinaryReader(ms))
                        {
                            PacketHeader ph = ReadHeader(w);
                            if (VerifyHeader(ph))
                            {
                                AtlasDP sdp = new AtlasDP();
                                using (MemoryStream ms2 = Zipper.UnzipToMS(w.ReadBytes(w.ReadInt32())))
                                {
                                    sdp.fromBytes(ms2.ToArray());
                                    sdp.SecurityLvl = AtlasDP.eSecurityLvl.eSecure;
                                    HandleDataPackage(sdp);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }
        /// <summary>
        /// Replay check shared by all four secure receive paths: a timestamp equal to or newer than
        /// the last accepted one passes and becomes the new minimum. For example, after ticks 1000
        /// are accepted, a packet stamped 1000 passes and one stamped 999 is dropped. The sender's
        /// ticks are compared only with earlier packets, never with local time.
        /// </summary>
        bool VerifyHeader(PacketHeader aHeader)
        {
            if (aHeader.SentTime >= mLastPacketReceiveTime)
            {
                mLastPacketReceiveTime = aHeader.SentTime;
                return true;
            }
            return false;
        }
        /// <summary>
        /// Reads the 9-byte layout written by MakePacketHeader: a version byte, which is stored but
        /// not checked, and an Int64 of ticks.
        /// </summary>
        PacketHeader ReadHeader(BinaryReader r)
        {
            PacketHeader h = new PacketHeader();
            h.Version = r.ReadByte();
            h.SentTime = new DateTime(r.ReadInt64());
            return h;
        }
        /// <summary>
        /// Builds the 9-byte header: version byte 1 followed by DateTime.Now in ticks.
        /// </summary>
        byte[] MakePacketHeader()
        {
            using (MemoryStream ms = new MemoryStream())
            {
                using (BinaryWriter w = new BinaryWriter(ms))
                {
                    w.Write(System.Convert.ToByte(1));
                    w.Write(DateTime.Now.Ticks);
                    return ms.ToArray();
                }
            }
        }
        #endregion
        /// <summary>
        /// A non-empty RALNELOR_SOCKET_KEY environment variable replaces the built-in key for every
        /// key ID. Otherwise each named eSecureKey maps to its constant, and eNone or an unlisted
        /// value gives an empty string.
        /// </summary>
        internal static string GetSecureKey(eSecureKey aKeyID)
        {
            string setKey = Environment.GetEnvironmentVariable("RALNELOR_SOCKET_KEY");
            if (!string.IsNullOrEmpty(setKey))
            {
                return setKey;
            }
            switch (aKeyID)
            {
                case eSecureKey.Ordering:
                    return OrderingServerPublicKey;
                case eSecureKey.Test:
                    return TestRemoteRSAPublicKey;
                case eSecureKey.Login:
                    return LoginServerPublicKey;
                case eSecureKey.Trade:
                    return TradeServerPublicKey;
                case eSecureKey.Data:
                    return DataServerPublicKey;
                case eSecureKey.Data2:
                    return Data2ServerPublicKey;
                default:
                    return "";
            }
        }
        /// <summary>
        /// True from the moment a handshake sets SharedKey until onDisconnect clears it.
        /// </summary>
        public bool IsSecureChannel()
        {
            return SharedKey != null;
        }
        /// <summary>
        /// The pack's remote public key and local key pair are installed before the eHandshake
        /// package with the pack's Data is sent, so both are in place when FinishHandshake handles
        /// the reply. If GetLoginPack returns null, nothing is sent and the channel stays
        /// unencrypted.
        /// </summary>
        protected void OpenSecureChannel(eSecureKey aKey)
        {
            var key = SecureKeyManager.GetLoginPack(aKey);
            if (key != null)
            {
                RemoteRSAPublicKey = key.aRemoteRSAPublicKey;
                mMyRSAKey = key.MyRSAKey;

                AtlasDP dp = new AtlasDP(SpecialMainType, (byte)eMsgType.eHandshake);
                dp.Data = key.Data;
                SendData(dp);
            }
        }
        /// <summary>
        /// Handles eHandshakeReturn: the reply is a series of length-prefixed RSA blocks decrypted
        /// with the local private key. The plaintext holds the AES shared key, the HMAC key as a
        /// BinaryReader string, and optionally a boolean followed by the small AES key. Decryption
        /// and parsing errors are not caught here, so they reach the caller of HandleDataPackage.
        /// </summary>
        void FinishHandshake(AtlasDP dp)
        {
            //Decrypt the message with my private key
            RSACrypt RSA = new RSACrypt(mMyRSAKey, RSACrypt.LOCAL_KEY_SIZE);
            byte[] key = DecryptLongArray(dp.Data, RSA);
            using (MemoryStream ms = new MemoryStream(key))
            {
                using (BinaryReader w = new BinaryReader(ms))
                {
                    SharedKey = new AESCrypt.AESKey(w);
                    HashKey = w.ReadString();
                    // A reply that ends right after the HMAC key leaves SmallSharedKey as it was.
                    if (ms.Position < ms.Length)
                    {
                        if (w.ReadBoolean() == true)
                        {
                            SmallSharedKey = new AESCrypt.AESKey(w);
                        }
                    }
                    mConnectionComplete = true;
                    try
                    {
                        // An exception from the status handler is ignored, so the installed keys
                        // stay in place.
                        this.onConnectStatusChanged(eConnectedStatus.Encrypted);
                    }
                    catch (Exception)
                    {

                    }
                }
            }
        }
        /// <summary>
        /// RSA-encrypts data of any length by splitting it into chunks of at most 50 bytes and
        /// writing each ciphertext with a 4-byte length prefix. For example, 120 bytes give chunks
        /// of 50, 50 and 20, so three prefixed blocks. An empty array yields an empty result.
        /// </summary>
        public static byte[] EncryptLongArray(byte[] Dat, RSACrypt Encrypt)
        {
            using (MemoryStream ms = new MemoryStream())
            {
                using (BinaryWriter w = new BinaryWriter(ms))
                {
                    using (MemoryStream ms2 = new MemoryStream(Dat))
                    {
                        using (BinaryReader r = new BinaryReader(ms2))
                        {
                            while (ms2.Position < ms2.Length)
                            {
                                int len = Math.Min(50 ,(int)(ms2.Length - ms2.Position));
                                byte[] tmp = r.ReadBytes(len);
                                byte[] E = Encrypt.Encrypt(tmp);
                                w.Write(E.Length);
                                w.Write(E);
                            }
                        }
                    }
                    return ms.ToArray();
                }
            }
        }
        /// <summary>
        /// Inverse of EncryptLongArray: reads length-prefixed blocks until the input ends, decrypts
        /// each one and concatenates the plaintexts. Truncated input throws from the reader.
        /// </summary>
        public byte[] DecryptLongArray(byte[] Dat, RSACrypt Decrypt)
        {
            using (MemoryStream ms = new MemoryStream())
            {
                using (BinaryWriter w = new BinaryWriter(ms))
                {
                    using (MemoryStream ms2 = new MemoryStream(Dat))
                    {
                        using (BinaryReader r = new BinaryReader(ms2))
                        {
                            while (ms2.Position < ms2.Length)
                            {
                                int len = r.ReadInt32();
                                byte[] tmp = r.ReadBytes(len);
                                byte[] E = Decrypt.Decrypt(tmp);
                                w.Write(E);
                            }
                        }
                    }
                    return ms.ToArray();
                }
            }
        }
        /// <summary>
        /// Output layout is a 4-byte ciphertext length, the ciphertext, a 4-byte length for the
        /// RSA-encrypted HMAC-SHA1, then that block; the capacity hint adds 8 for the two prefixes.
        /// VerifySigning reads this same layout.
        /// </summary>
        static byte[] SignData(byte[] bytes, string HashKey, string RemoteRSAPublicKey)
        {
            byte[] hash = Hash.ComputeHashBytes(bytes, Hash.HashAlgorithmEnum.HMAC_SHA1, null, HashKey);
            RSACrypt Enc = new RSACrypt(RemoteRSAPublicKey, RSACrypt.SERVER_KEY_SIZE);
            byte[] hashEnc = Enc.Encrypt(hash);
            using (MemoryStream ms = new MemoryStream(bytes.Length + hashEnc.Length + 8))
            {
                using (BinaryWriter w = new BinaryWriter(ms))
                {
                    w.Write(bytes.Length);
                    w.Write(bytes);
                    w.Write(hashEnc.Length);
                    w.Write(hashEnc);
                    return ms.ToArray();
                }
            }
        }
        /// <summary>
        /// Holder for a decoded header; SentTime defaults to tick 0.
        /// </summary>
        class PacketHeader
        {
            public byte Version;
            public DateTime SentTime = new DateTime(0);
        }
        /// <summary>
        /// Result of VerifySigning; data is set only when success is true.
        /// </summary>
        class VerifyReturn
        {
            public bool success = false;
            public byte[] data;
        }
        /// <summary>
        /// Splits the SignData layout, RSA-decrypts the hash block with the local key and
        /// recomputes the HMAC over the data part with HashKey. The two hashes are compared as
        /// Base64 strings. On a mismatch, success stays false and data stays null; malformed input
        /// throws to the caller.
        /// </summary>
        static VerifyReturn VerifySigning(byte[] bytes, string HashKey, RSACrypt.RSAKey RSAKey)
        {
            VerifyReturn r = new VerifyReturn();
            RSACrypt Dec = new RSACrypt(RSAKey, RSACrypt.LOCAL_KEY_SIZE);
            using (MemoryStream ms = new MemoryStream(bytes))
            {
                using (BinaryReader w = new BinaryReader(ms))
                {
                    int len1 = w.ReadInt32();
                    byte[] data = w.ReadBytes(len1);
                    int len2 = w.ReadInt32();
                    byte[] dataHash = w.ReadBytes(len2);
                    byte[] hash1 = Dec.Decrypt(dataHash);
                    byte[] hash2 = Hash.ComputeHashBytes(data, Hash.HashAlgorithmEnum.HMAC_SHA1, null, HashKey);
                    if (Convert.ToBase64String(hash1) == Convert.ToBase64String(hash2))
                    {
                        r.success = true;
                        r.data = data;
                    }
                }
            }
            return r;
        }

        /// <summary>
        /// Subtypes used under SpecialMainType. This class sends or handles only the handshake pair
        /// and the four data values from 50 to 53.
        /// </summary>
        internal enum eMsgType : byte
        {
            eHandshake = 1,
            eHandshakeReturn = 2,
            eEncryptedAndSignedData = 50,
            eEncryptedAndSignedAndZippedData = 51,
            eEncryptedAndSignedDataSmall = 52,
            eEncryptedAndSignedAndZippedDataSmall = 53,

            ePooledDataPackages = 100,
            eStreamSend = 101,
            eStreamReply = 102,
        }
        /// <summary>
        /// Gzip-compresses Data into a new stream and rewinds it to position 0 for reading. The
        /// leaveOpen flag keeps ms usable after the GZipStream is disposed at the end of the using
        /// block. The caller owns and disposes the returned stream. Any exception during
        /// compression is swallowed, and the stream is returned with whatever had been written.
        /// </summary>
        public static MemoryStream ZipToMS(byte[] Data)
        {
            MemoryStream ms = new MemoryStream();

            try
            {
                using (System.IO.Compression.GZipStream stream = new System.IO.Compression.GZipStream(ms, System.IO.Compression.CompressionLevel.Optimal, true))
                {
                    stream.Write(Data, 0, Data.Length);
                    stream.Flush();
                }
            }
            catch (Exception)
            {
                
            }
            ms.Position = 0;
            return ms;
        }

        /// <summary>
        /// Selects which built-in public key GetSecureKey returns and which prepared pack
        /// OpenSecureChannel requests.
        /// </summary>
        public enum eSecureKey
        {
            eNone = 0,
            Ordering = 1,
            Test = 2,
            Login = 3,
            Trade = 4,
            Data = 5,
            Data2 = 6,
        }

        /// <summary>
        /// Values passed to ConnectStatusChanged; Encrypted follows Connected once a handshake
        /// reply has been processed.
        /// </summary>
        public enum eConnectedStatus
        {
            Connected,
            ConnectFailed,
            Disconnected,
            Encrypted,
        }
        #endregion
    }
}
