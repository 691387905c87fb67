// Stands in for the phone: each start loads the app (with the Android stand-in) afresh in a load
// context of its own, so a restart begins with the app's static state new, as a new process does,
// and keeps its data folder. Start() and Run(command) return the screen the device prints.
using System;
using System.IO;
using System.Reflection;
using System.Runtime.Loader;

namespace StandIn
{
    public sealed class Device : IDisposable
    {
        readonly string dataDir;
        Func<string, string> run;
        Action stop;

        // dataDir: the device's data folder; null takes RALNELOR_DEVICE_DATA, else a temp folder.
        public Device(string dataDir = null) { this.dataDir = dataDir; }

        public bool Running => run != null;

        public string Start()
        {
            var context = new AppLoadContext(Path.GetDirectoryName(typeof(Device).Assembly.Location));
            var phone = Activator.CreateInstance(context.LoadFromAssemblyPath(typeof(Device).Assembly.Location).GetType("StandIn.Phone", true));
            run = (Func<string, string>)Delegate.CreateDelegate(typeof(Func<string, string>), phone, "Run");
            stop = (Action)Delegate.CreateDelegate(typeof(Action), phone, "Stop");
            return ((Func<string, string>)Delegate.CreateDelegate(typeof(Func<string, string>), phone, "Start"))(dataDir);
        }

        // One command line; "restart" quits and starts the app again, "quit" quits (and returns "").
        public string Run(string command)
        {
            switch (command.Trim())
            {
                case "restart":
                    Quit();
                    return Start();
                case "quit":
                    Quit();
                    return "";
                default:
                    return run(command);
            }
        }

        public void Quit()
        {
            stop?.Invoke();
            run = null;
            stop = null;
        }

        public void Dispose() => Quit();

        // Loads the app's assemblies from the device's folder; the framework's stay shared.
        sealed class AppLoadContext : AssemblyLoadContext
        {
            static readonly string framework = Path.GetDirectoryName(typeof(object).Assembly.Location);
            readonly string folder;

            internal AppLoadContext(string folder) { this.folder = folder; }

            protected override Assembly Load(AssemblyName name)
            {
                var path = Path.Combine(folder, name.Name + ".dll");
                return File.Exists(path) && !File.Exists(Path.Combine(framework, name.Name + ".dll")) ? LoadFromAssemblyPath(path) : null;
            }
        }
    }
}
