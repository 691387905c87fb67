using System;
using System.IO;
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
}
