// Stands in for Android's resources: the platform's ids (Android.Resource) and the app's resources,
// read from its Resources/ folder (layout, menu, values) beside its assembly, with the ids of its
// Resource class (found by reflection). Layout XML becomes views, menu XML menu items.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Android.Content;
using Android.Util;
using Android.Views;

namespace Android
{
    public sealed class Resource
    {
        public sealed class Drawable
        {
            public const int IcDialogAlert = 17301543;
            public const int IcDialogInfo = 17301659;
            public const int ListSelectorBackground = 17301602;
        }

        public sealed class Layout
        {
            public const int SimpleSpinnerItem = 17367048;
            public const int SimpleSpinnerDropDownItem = 17367049;
        }

        public sealed class Id
        {
            public const int Home = 16908332;
            public const int Text1 = 16908308;
        }
    }

    internal static class ResourceTable
    {
        internal const string AndroidNs = "http://schemas.android.com/apk/res/android";
        static Assembly app;
        static string folder;
        static Dictionary<string, Dictionary<string, int>> byName;
        static Dictionary<int, string> names;
        static readonly Dictionary<string, string> strings = new Dictionary<string, string>();
        static readonly Dictionary<string, string[]> arrays = new Dictionary<string, string[]>();
        static readonly Dictionary<string, Type> viewTypes = new Dictionary<string, Type>();

        internal static void Init(Assembly appAssembly)
        {
            app = appAssembly;
            folder = Path.Combine(Path.GetDirectoryName(app.Location), "Resources");
            var resource = app.GetTypes().First(t => t.Name == "Resource" && t.GetNestedType("Layout") != null);
            byName = resource.GetNestedTypes().ToDictionary(t => t.Name.ToLowerInvariant(), Consts);
            byName["android:id"] = Consts(typeof(Resource.Id)).ToDictionary(p => p.Key.ToLowerInvariant(), p => p.Value);
            names = new Dictionary<int, string>();
            foreach (var kind in new[] { "android:id", "id", "drawable", "mipmap", "layout" })
                if (byName.TryGetValue(kind, out var map))
                    foreach (var p in map) names[p.Value] = p.Key;
            foreach (var file in Directory.Exists(Path.Combine(folder, "values")) ? Directory.GetFiles(Path.Combine(folder, "values"), "*.xml") : new string[0])
                foreach (var e in XDocument.Load(file).Root.Elements())
                {
                    if (e.Name.LocalName == "string") strings[(string)e.Attribute("name")] = e.Value;
                    else if (e.Name.LocalName == "string-array") arrays[(string)e.Attribute("name")] = e.Elements("item").Select(i => i.Value).ToArray();
                }
        }

        static Dictionary<string, int> Consts(Type t) => t.GetFields(BindingFlags.Public | BindingFlags.Static)
            .Where(f => f.IsLiteral && f.FieldType == typeof(int)).ToDictionary(f => f.Name, f => (int)f.GetRawConstantValue());

        static string NameOf(string kind, int id) => byName[kind].FirstOrDefault(p => p.Value == id).Key
            ?? throw new ArgumentException($"no {kind} resource with id {id}");

        // The name of an id, drawable, mipmap or layout (an app id before the platform's), or null.
        internal static string IdName(int id) => names.TryGetValue(id, out var n) ? n : null;

        internal static int IdOf(string name) =>
            byName["id"].TryGetValue(name, out var id) || byName["android:id"].TryGetValue(name.ToLowerInvariant(), out id) ? id : 0;

        /// <summary>
        /// An id with no string resource throws ArgumentException here, where Android's
        /// Resources.GetString throws Resources.NotFoundException.
        /// </summary>
        internal static string String(int id) => strings[NameOf("string", id)];
        internal static string[] StringArray(int id) => arrays[NameOf("array", id)];

        // A value from XML: @string/name is looked up, anything else is the text itself.
        internal static string Text(string value) =>
            value != null && value.StartsWith("@string/") ? strings[value.Substring(8)] : value;

        // @+id/name, @id/name, @android:id/name, @drawable/name, @mipmap/name.
        internal static int Reference(string value)
        {
            var slash = value.IndexOf('/');
            var kind = value.Substring(1, slash - 1).TrimStart('+');
            var name = value.Substring(slash + 1);
            if (kind == "android:id") name = name.ToLowerInvariant();
            return byName.TryGetValue(kind, out var map) && map.TryGetValue(name, out var id) ? id
                : throw new InvalidOperationException($"{value} is not in the app's Resource class");
        }

        static XElement Load(string kind, int id)
        {
            var name = NameOf(kind, id);
            var dir = Path.Combine(folder, kind);
            var file = Directory.GetFiles(dir, "*.xml").FirstOrDefault(f => Path.GetFileNameWithoutExtension(f) == name)
                ?? Directory.GetFiles(dir, "*.xml").First(f => string.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase));
            return XDocument.Load(file).Root;
        }

        internal static View Inflate(Context context, int layout, ViewGroup root, bool attachToRoot)
        {
            XNamespace android = AndroidNs;
            // The platform's spinner rows: a text view with id text1.
            var xml = layout == Resource.Layout.SimpleSpinnerItem || layout == Resource.Layout.SimpleSpinnerDropDownItem
                ? new XElement("TextView", new XAttribute(android + "id", "@android:id/text1"))
                : Load("layout", layout);
            var view = Build(context, xml);
            if (root == null || !attachToRoot) return view;
            root.AddView(view);
            return root;
        }

        /// <summary>
        /// Only view elements are built: a merge, include or fragment tag finds no view class in
        /// ViewType and throws, whereas Android's LayoutInflater handles those tags itself.
        /// </summary>
        static View Build(Context context, XElement e)
        {
            var type = ViewType(e.Name.LocalName);
            var view = (View)Activator.CreateInstance(type, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, new object[] { context, new AttributeSet(e) }, null);
            if (view is ViewGroup group)
                foreach (var child in e.Elements()) group.AddView(Build(context, child));
            return view;
        }

        // A plain name is a platform widget; a dotted one a support or app class by its full name.
        static Type ViewType(string name)
        {
            lock (viewTypes)
            {
                if (viewTypes.TryGetValue(name, out var type)) return type;
                var stub = typeof(View).Assembly;
                // A dotted name is matched against full type names ignoring case, so an element
                // named android.support.v7.widget.Toolbar finds the Toolbar class here.
                type = name.Contains('.')
                    ? stub.GetTypes().Concat(app.GetTypes()).FirstOrDefault(t => string.Equals(t.FullName, name, StringComparison.OrdinalIgnoreCase))
                    : stub.GetType("Android.Widget." + name) ?? stub.GetType("Android.Views." + name);
                if (type == null || !typeof(View).IsAssignableFrom(type)) throw new InvalidOperationException("no view class for layout element " + name);
                return viewTypes[name] = type;
            }
        }

        /// <summary>
        /// Items inside a submenu are added to the top menu here, where Android's MenuInflater
        /// builds a submenu; of each item only id, title and visible are read, and the order is the
        /// item's position in the file.
        /// </summary>
        internal static void InflateMenu(int menuRes, IMenu menu)
        {
            XNamespace android = AndroidNs;
            var order = 0;
            foreach (var item in Load("menu", menuRes).Descendants("item"))
            {
                var id = (string)item.Attribute(android + "id");
                var added = menu.Add(0, id == null ? 0 : Reference(id), order++, Text((string)item.Attribute(android + "title")));
                if ((string)item.Attribute(android + "visible") == "false") added.SetVisible(false);
            }
        }
    }
}

namespace Android.Util
{
    public interface IAttributeSet { }

    // The attributes of one layout element.
    internal sealed class AttributeSet : Java.Lang.Object, IAttributeSet
    {
        readonly XElement element;
        internal AttributeSet(XElement element) { this.element = element; }

        internal string Get(string name) => (string)element.Attribute(XName.Get(name, ResourceTable.AndroidNs));

        internal int Id => Get("id") is string id ? ResourceTable.Reference(id) : -1;
        internal string Text => ResourceTable.Text(Get("text"));
        internal string Hint => ResourceTable.Text(Get("hint"));
        internal int Src => Get("src") is string src ? ResourceTable.Reference(src) : 0;

        internal ViewStates Visibility => Get("visibility") switch
        {
            "gone" => ViewStates.Gone,
            "invisible" => ViewStates.Invisible,
            _ => ViewStates.Visible,
        };
    }

    public static class Log
    {
        /// <summary>
        /// Returns 0 here, where Android's Log.d returns the number of bytes written.
        /// </summary>
        public static int Debug(string tag, string msg)
        {
            Android.App.ActivityThread.Log("D/" + tag + ": " + msg);
            return 0;
        }

        public static int Debug(string tag, string format, params object[] args) => Debug(tag, string.Format(format, args));
    }
}
