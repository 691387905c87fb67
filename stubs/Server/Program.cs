// Stand-in for the mobile web service and the socket server, run as a program (stubs/start.sh):
// starts both on free loopback ports, writes the settings that point the app at them to the file
// named by --env-file (shell export lines), or else to standard output, and runs until standard input
// ends or the process is stopped.
using System;
using System.IO;
using System.Threading;

namespace RALNELOR.Stubs.Server
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string envFile = null, data = null;
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                if (args[i] == "--env-file") envFile = args[i + 1];
                else if (args[i] == "--data") data = args[i + 1];
            }
            using (var server = StandInServer.Start(data))
            {
                var lines = "export RALNELOR_APP_URL='" + server.AppUrl + "'\n" +
                            "export RALNELOR_SOCKET_HOST='" + server.SocketHost + "'\n" +
                            "export RALNELOR_SOCKET_PORT='" + server.SocketPort + "'\n" +
                            "export RALNELOR_SOCKET_KEY='" + server.PublicKeyXml + "'\n";
                if (envFile != null)
                {
                    File.WriteAllText(envFile + ".tmp", lines);
                    File.Move(envFile + ".tmp", envFile, true);
                }
                else
                {
                    Console.Write(lines);
                    Console.Out.Flush();
                }
                var done = new ManualResetEventSlim();
                AppDomain.CurrentDomain.ProcessExit += (s, e) => done.Set();
                Console.CancelKeyPress += (s, e) => { e.Cancel = true; done.Set(); };
                if (envFile == null)
                {
                    // Run until standard input ends.
                    new Thread(() => { while (Console.In.ReadLine() != null) { } done.Set(); }) { IsBackground = true }.Start();
                }
                done.Wait();
            }
            return 0;
        }
    }
}
