// Stands in for Android.Content (Context, Intent, shared preferences kept as files in the device's
// data folder), Android.Content.Res, Android.Content.PM and Android.Provider.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Android.App;
using Android.Content.PM;
using Android.Content.Res;
using Android.Graphics.Drawables;
using Android.Views;
using Android.Views.InputMethods;

namespace Android.Content
{
    public class Context : Java.Lang.Object
    {
        public const string InputMethodService = "input_method";
        public const string LayoutInflaterService = "layout_inflater";

        public ISharedPreferences GetSharedPreferences(string name, FileCreationMode mode) => SharedPreferences.Get(name);

        public virtual Java.Lang.Object GetSystemService(string name) => name switch
        {
            LayoutInflaterService => new LayoutInflater(this),
            InputMethodService => new InputMethodManager(),
            _ => null,
        };

        public AssetManager Assets => new AssetManager();
        public Drawable GetDrawable(int id) => new Drawable(id);
        public string PackageName => ActivityThread.Package;
        public PackageManager PackageManager => new PackageManager();
        public ContentResolver ContentResolver => new ContentResolver();
    }

    public class ContentResolver : Java.Lang.Object { }

    [Flags]
    public enum ActivityFlags { ClearTop = 0x04000000 }

    public class Intent : Java.Lang.Object
    {
        public Intent(Context packageContext, Type type) { Component = type; }

        internal Type Component { get; }
        internal ActivityFlags Flags { get; private set; }

        public Intent AddFlags(ActivityFlags flags)
        {
            Flags |= flags;
            return this;
        }

        // No code puts extras, so there are none.
        public Android.OS.Bundle Extras => null;
    }

    public enum FileCreationMode { Private = 0 }

    public class DialogClickEventArgs : EventArgs
    {
        public DialogClickEventArgs(int which) { Which = which; }
        public int Which { get; }
    }

    public interface ISharedPreferences
    {
        string GetString(string key, string defValue);
        bool GetBoolean(string key, bool defValue);
        ISharedPreferencesEditor Edit();
    }

    public interface ISharedPreferencesEditor
    {
        ISharedPreferencesEditor PutString(string key, string value);
        ISharedPreferencesEditor PutBoolean(string key, bool value);
        ISharedPreferencesEditor Remove(string key);
        void Apply();
    }

    // One preferences file, kept as Android keeps it: shared_prefs/NAME.xml, <map> of typed entries.
    internal sealed class SharedPreferences : Java.Lang.Object, ISharedPreferences
    {
        static readonly Dictionary<string, SharedPreferences> open = new Dictionary<string, SharedPreferences>();
        readonly string path;
        readonly Dictionary<string, object> map = new Dictionary<string, object>();

        SharedPreferences(string path)
        {
            this.path = path;
            if (!File.Exists(path)) return;
            foreach (var e in XDocument.Load(path).Root.Elements())
                map[(string)e.Attribute("name")] = e.Name.LocalName == "boolean" ? bool.Parse((string)e.Attribute("value")) : e.Value;
        }

        internal static SharedPreferences Get(string name)
        {
            lock (open)
            {
                if (!open.TryGetValue(name, out var prefs))
                    open[name] = prefs = new SharedPreferences(Path.Combine(ActivityThread.DataDir, "shared_prefs", name + ".xml"));
                return prefs;
            }
        }

        public string GetString(string key, string defValue) { lock (map) return map.TryGetValue(key, out var v) && v is string s ? s : defValue; }
        public bool GetBoolean(string key, bool defValue) { lock (map) return map.TryGetValue(key, out var v) && v is bool b ? b : defValue; }
        public ISharedPreferencesEditor Edit() => new Editor(this);

        void Save()
        {
            var doc = new XElement("map", map.Select(p => p.Value is bool b
                ? new XElement("boolean", new XAttribute("name", p.Key), new XAttribute("value", b ? "true" : "false"))
                : new XElement("string", new XAttribute("name", p.Key), p.Value)));
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            doc.Save(path);
        }

        sealed class Editor : Java.Lang.Object, ISharedPreferencesEditor
        {
            readonly SharedPreferences prefs;
            readonly List<Action<Dictionary<string, object>>> changes = new List<Action<Dictionary<string, object>>>();
            internal Editor(SharedPreferences prefs) { this.prefs = prefs; }

            public ISharedPreferencesEditor PutString(string key, string value) { changes.Add(m => m[key] = value); return this; }
            public ISharedPreferencesEditor PutBoolean(string key, bool value) { changes.Add(m => m[key] = value); return this; }
            public ISharedPreferencesEditor Remove(string key) { changes.Add(m => m.Remove(key)); return this; }

            /// <summary>
            /// Apply writes the XML file before it returns in this stub; Android updates the
            /// in-memory values at once and writes the file to disk in the background.
            /// </summary>
            public void Apply()
            {
                lock (prefs.map)
                {
                    foreach (var change in changes) change(prefs.map);
                    prefs.Save();
                }
            }
        }
    }
}

namespace Android.Content.Res
{
    public class AssetManager : Java.Lang.Object { }
}

namespace Android.Content.PM
{
    public enum PackageInfoFlags { None = 0 }

    public class PackageInfo : Java.Lang.Object
    {
        public string VersionName { get; internal set; }
    }

    public class PackageManager : Java.Lang.Object
    {
        /// <summary>
        /// The package name and flags are ignored in this stub, so any name gives this app's
        /// version; Android throws NameNotFoundException for a package that is not installed.
        /// </summary>
        public PackageInfo GetPackageInfo(string packageName, PackageInfoFlags flags) => new PackageInfo { VersionName = ActivityThread.VersionName };
    }
}

namespace Android.Provider
{
    public static class Settings
    {
        public static class Secure
        {
            public const string AndroidId = "android_id";

            // The device's id: made once and kept in its data folder.
            public static string GetString(Android.Content.ContentResolver resolver, string name)
            {
                // Only android_id is kept in this stub, and any other setting gives null, while
                // Android returns that setting's value when it exists.
                if (name != AndroidId) return null;
                var file = Path.Combine(ActivityThread.DataDir, "android_id");
                if (!File.Exists(file)) File.WriteAllText(file, Guid.NewGuid().ToString("N").Substring(0, 16));
                return File.ReadAllText(file);
            }
        }
    }
}
