using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using System.Threading;
using RALNELOR.Stubs.Server;
using StandIn;

// The server and device tests set process-wide settings, so no two tests run at once.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace RALNELOR.Tests
{
    /// <summary>
    /// The app on the stand-in device against the server stand-in, both started for one test, with the
    /// app's settings pointed at the server and restored after. Tests using it join [Collection("Device")].
    /// </summary>
    public sealed class AppSession : IDisposable
    {
        public readonly StandInServer Server = StandInServer.Start();
        public readonly Device Device;
        public string Screen;
        readonly IDisposable settings;
        readonly string data = Path.Combine(Path.GetTempPath(), "ralnelor-device-" + Guid.NewGuid().ToString("N"));

        public AppSession()
        {
            settings = Server.UseSettings();
            Device = new Device(data);
            Screen = Device.Start();
        }

        public string DataFolder => data;

        /// <summary>Runs the commands one after another and returns the last screen.</summary>
        public string Run(params string[] commands)
        {
            foreach (var c in commands)
                Screen = Device.Run(c);
            return Screen;
        }

        /// <summary>First start through onboarding and registration to the root screen.</summary>
        public string SignUp(string email = "ann@example.test", string password = "secret1")
        {
            return Run("page onboardingPager 4", "type txtEmail " + email, "tap btnContinue",
                "type txtRegisterNickname Ann", "type txtRegisterPass2 " + password, "tap cbxTerms", "tap btnRegisterCreate");
        }

        public void Dispose()
        {
            Device.Dispose();
            settings.Dispose();
            Server.Dispose();
            try { Directory.Delete(data, true); } catch (IOException) { }
        }
    }

    /// <summary>Counts the HTTP requests this process sends whose path and query hold the given text.</summary>
    sealed class RequestCounter : IObserver<DiagnosticListener>, IObserver<KeyValuePair<string, object>>, IDisposable
    {
        public int Count;
        readonly string text;
        readonly List<IDisposable> subscriptions = new List<IDisposable>();

        public RequestCounter(string text)
        {
            this.text = text;
            subscriptions.Add(DiagnosticListener.AllListeners.Subscribe(this));
        }

        public void OnNext(DiagnosticListener l)
        {
            if (l.Name == "HttpHandlerDiagnosticListener") lock (subscriptions) subscriptions.Add(l.Subscribe(this, n => n == "System.Net.Http.Request"));
        }

        public void OnNext(KeyValuePair<string, object> e)
        {
            var request = e.Value.GetType().GetProperty("Request").GetValue(e.Value) as HttpRequestMessage;
            if (request.RequestUri.PathAndQuery.Contains(text)) Interlocked.Increment(ref Count);
        }

        public void OnCompleted() { }
        public void OnError(Exception error) { }
        public void Dispose() { lock (subscriptions) subscriptions.ForEach(x => x.Dispose()); }
    }
}
