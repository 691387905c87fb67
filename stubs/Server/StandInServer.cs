// Stand-in for the mobile web service and the socket server together: starts both on free ports of
// 127.0.0.1, in-process (tests) or from Program (stubs/start.sh).
using System;
using System.Collections.Generic;

namespace RALNELOR.Stubs.Server
{
    public sealed class StandInServer : IDisposable
    {
        readonly ServerData db;
        readonly WebService web;
        readonly SocketServer socket;

        /// <summary>The web root, e.g. http://127.0.0.1:PORT/ (what RALNELOR_APP_URL carries).</summary>
        public string AppUrl => web.Url;
        public string SocketHost => "127.0.0.1";
        public int SocketPort => socket.Port;
        /// <summary>The socket server's RSA public key XML (3072-bit, made at start; what RALNELOR_SOCKET_KEY carries).</summary>
        public string PublicKeyXml => socket.PublicKeyXml;

        StandInServer(string dataFolder)
        {
            db = new ServerData(dataFolder ?? ServerData.DefaultFolder());
            web = new WebService(db);
            socket = new SocketServer(db);
        }

        /// <summary>Starts the web service and the socket server on free loopback ports.</summary>
        public static StandInServer Start(string dataFolder = null)
        {
            var s = new StandInServer(dataFolder);
            s.web.Start();
            s.socket.Start();
            return s;
        }

        public void Stop()
        {
            web.Stop();
            socket.Stop();
        }

        public void Dispose()
        {
            Stop();
        }

        /// <summary>For tests only: sets the paid tiers of a stored user (every user starts unpaid).</summary>
        public void SetPaid(string email, bool easyScan, bool rt)
        {
            lock (db.Lock)
            {
                var u = db.UserByEmail(email);
                u.EasyScan = easyScan;
                u.Rt = rt;
            }
        }

        /// <summary>Points RALNELOR_APP_URL, RALNELOR_SOCKET_HOST, RALNELOR_SOCKET_PORT and RALNELOR_SOCKET_KEY at this server; disposing restores the earlier values.</summary>
        public IDisposable UseSettings()
        {
            return new Settings(new Dictionary<string, string>
            {
                ["RALNELOR_APP_URL"] = AppUrl,
                ["RALNELOR_SOCKET_HOST"] = SocketHost,
                ["RALNELOR_SOCKET_PORT"] = SocketPort.ToString(),
                ["RALNELOR_SOCKET_KEY"] = PublicKeyXml,
            });
        }

        sealed class Settings : IDisposable
        {
            readonly Dictionary<string, string> old = new Dictionary<string, string>();

            public Settings(Dictionary<string, string> values)
            {
                foreach (var kv in values)
                {
                    old[kv.Key] = Environment.GetEnvironmentVariable(kv.Key);
                    Environment.SetEnvironmentVariable(kv.Key, kv.Value);
                }
            }

            public void Dispose()
            {
                foreach (var kv in old) Environment.SetEnvironmentVariable(kv.Key, kv.Value);
            }
        }
    }
}
