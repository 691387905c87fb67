// Stands in for the phone (the half loaded with the app): starts the launcher activity, issues a push
// token to the app's Firebase service on the first start, carries out one command on the UI thread,
// waits for the UI to settle and prints the screen.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Loader;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Android;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Support.V4.View;
using Android.Support.V4.Widget;
using Android.Support.V7.App;
using Android.Support.V7.Widget;
using Android.Views;
using Android.Widget;
using Firebase.Iid;

namespace StandIn
{
    public sealed class Phone
    {
        const string TokenAction = "com.google.firebase.INSTANCE_ID_EVENT";
        Looper looper;

        sealed class DeviceError : Exception
        {
            public DeviceError(string message) : base(message) { }
        }

        public string Start(string dataDir)
        {
            var app = AssemblyLoadContext.GetLoadContext(typeof(Phone).Assembly).LoadFromAssemblyName(new AssemblyName("RALNELORMobile"));
            ActivityThread.Start(app, dataDir);
            looper = ActivityThread.Looper;
            var types = app.GetTypes();
            var launcher = types.First(t => t.GetCustomAttribute<ActivityAttribute>()?.MainLauncher == true);
            ActivityThread.StartActivity(new Intent(Application.Context, launcher));
            looper.Settle();
            IssuePushToken(types);
            return Screen(null);
        }

        public void Stop() => ActivityThread.Stop();

        // As a phone does on the app's first start; later starts keep the same token.
        void IssuePushToken(Type[] types)
        {
            var file = Path.Combine(ActivityThread.DataDir, "push-token");
            var first = !File.Exists(file);
            if (first) File.WriteAllText(file, Guid.NewGuid().ToString("N"));
            FirebaseInstanceId.Instance.Token = File.ReadAllText(file);
            var service = types.FirstOrDefault(t => t.GetCustomAttribute<ServiceAttribute>() != null
                && t.GetCustomAttributes<IntentFilterAttribute>().Any(f => f.Actions.Contains(TokenAction)));
            if (!first || service == null) return;
            try
            {
                var instance = (FirebaseInstanceIdService)Activator.CreateInstance(service);
                looper.Invoke(() => { instance.OnCreate(); return 0; });
                Task.Run(instance.OnTokenRefresh).Wait();
            }
            catch (Exception e) { looper.Crash(e); }
            looper.Settle();
        }

        public string Run(string line)
        {
            line = line.Trim();
            var space = line.IndexOf(' ');
            var verb = space < 0 ? line : line.Substring(0, space);
            var rest = space < 0 ? "" : line.Substring(space + 1).Trim();
            string error = null;
            try
            {
                if (verb == "wait") Thread.Sleep(Number(rest));
                else if (verb != "") looper.Invoke(() => { Command(verb, rest); return 0; });
            }
            catch (DeviceError e) { error = e.Message; }
            looper.Settle();
            return Screen(error);
        }

        void Command(string verb, string rest)
        {
            var top = ActivityThread.Top ?? throw new DeviceError("the app is closed");
            var args = rest.Split(' ', 2, StringSplitOptions.RemoveEmptyEntries);
            string Arg(int i) => args.Length > i ? args[i] : throw new DeviceError(verb + ": missing argument");
            switch (verb)
            {
                case "tap":
                    var view = Find<View>(top, Arg(0));
                    if (view.Enabled) Act(() => view.PerformClick());
                    break;
                case "type":
                    var text = Find<TextView>(top, Arg(0));
                    var typed = args.Length > 1 ? args[1] : "";
                    // Key by key, as a keyboard types: each key changes the text once.
                    Act(() => { text.RequestFocus(); for (var i = typed.Length == 0 ? 0 : 1; i <= typed.Length; i++) text.Text = typed.Substring(0, i); });
                    break;
                case "key":
                    var target = Find<View>(top, Arg(0));
                    if (Arg(1) != "enter") throw new DeviceError("key: only enter");
                    Act(() =>
                    {
                        target.DispatchKeyEvent(new KeyEvent(KeyEventActions.Down, Keycode.Enter));
                        target.DispatchKeyEvent(new KeyEvent(KeyEventActions.Up, Keycode.Enter));
                    });
                    break;
                case "item":
                    TapRow(Find<ListView>(top, Arg(0)), Arg(1));
                    break;
                case "scroll":
                    var scrolled = Find<AbsListView>(top, Arg(0));
                    Act(scrolled.Scroll);
                    break;
                case "long":
                    var list = Find<ListView>(top, Arg(0));
                    var n = Index(Arg(1), list.Count);
                    var listener = list.contextMenuListener ?? throw new DeviceError(args[0] + " has no context menu");
                    Act(() =>
                    {
                        var info = new AdapterView.AdapterContextMenuInfo(list.Adapter.GetView(n, null, list), n, list.Adapter.GetItemId(n));
                        var menu = new Menu();
                        listener.OnCreateContextMenu(menu, list, info);
                        foreach (var item in menu.items) item.MenuInfo = info;
                        top.contextMenu = menu.items.Count > 0 ? menu : null;
                    });
                    break;
                case "menu":
                    if (top.contextMenu != null)
                    {
                        var item = Pick(top.contextMenu, rest);
                        top.contextMenu = null;
                        Act(() => top.PerformContextItemSelected(item));
                    }
                    else
                    {
                        var item = ResourceTable.IdOf(rest) == Resource.Id.Home ? new MenuItem { ItemId = Resource.Id.Home } : Pick(top.optionsMenu ?? top.PrepareOptionsMenu(), rest);
                        Act(() => top.OnOptionsItemSelected(item));
                    }
                    break;
                case "select":
                    var spinner = Find<Spinner>(top, Arg(0));
                    spinner.SetSelection(Index(Arg(1), spinner.Count));
                    break;
                case "page":
                    var pager = Find<ViewPager>(top, Arg(0));
                    var page = Number(Arg(1));
                    if (pager.Adapter == null) throw new DeviceError(args[0] + " has no pages");
                    Act(() => pager.Swipe(page));
                    break;
                case "drawer":
                    var drawer = Visible(top.content).OfType<DrawerLayout>().FirstOrDefault() ?? throw new DeviceError("no drawer on this screen");
                    var rows = drawer.Drawer as ListView ?? throw new DeviceError("the drawer holds no list");
                    Act(() => drawer.OpenDrawer((int)GravityFlags.Start));
                    TapRow(rows, Arg(0));
                    break;
                case "dialog":
                    Dialog dialog;
                    lock (ActivityThread.Dialogs) dialog = ActivityThread.Dialogs.LastOrDefault() ?? throw new DeviceError("no dialog open");
                    var choice = Index(Arg(0), (dialog.items?.Length ?? 0) + dialog.buttons.Count);
                    Act(() => dialog.Press(choice));
                    break;
                case "pause":
                    // Pause and resume run back to back here, with no onStop or onStart, unlike a
                    // phone leaving the app and coming back to it.
                    Act(() => { top.PerformPause(); top.PerformResume(); });
                    break;
                case "back":
                    Dialog open;
                    lock (ActivityThread.Dialogs) open = ActivityThread.Dialogs.LastOrDefault();
                    var opened = Visible(top.content).OfType<DrawerLayout>().FirstOrDefault(d => d.open);
                    if (top.contextMenu != null) top.contextMenu = null;
                    else if (open != null) { if (open.cancelable) open.Dismiss(); }
                    else if (opened != null) Act(() => opened.CloseDrawer(opened.Drawer));
                    else Act(top.OnBackPressed);
                    break;
                default:
                    throw new DeviceError("unknown command " + verb);
            }
        }

        // What the app does in answer is the app's; an exception from it is a crash on the screen.
        void Act(Action action)
        {
            try { action(); }
            catch (Exception e) { looper.Crash(e); }
        }

        void TapRow(ListView list, string arg)
        {
            var n = Index(arg, list.Count);
            if (list.Adapter.IsEnabled(n))
                Act(() => list.PerformItemClick(list.Adapter.GetView(n, null, list), n, list.Adapter.GetItemId(n)));
        }

        static int Number(string s) => int.TryParse(s, out var n) ? n : throw new DeviceError("not a number: " + s);

        static int Index(string s, int count)
        {
            var n = Number(s);
            return n >= 0 && n < count ? n : throw new DeviceError($"{n} is not in 0..{count - 1}");
        }

        static MenuItem Pick(Menu menu, string name) =>
            menu.items.FirstOrDefault(i => i.visible && (ResourceTable.IdName(i.ItemId) == name || i.ItemId.ToString() == name || string.Equals(i.title, name, StringComparison.OrdinalIgnoreCase)))
            ?? throw new DeviceError($"no menu item '{name}'");

        static T Find<T>(Activity top, string name) where T : View
        {
            var id = ResourceTable.IdOf(name);
            if (id == 0) throw new DeviceError($"no id '{name}' in Resource.Id");
            var view = Visible(top.content).FirstOrDefault(v => v.Id == id) ?? throw new DeviceError($"no visible view '{name}'");
            return view as T ?? throw new DeviceError($"'{name}' is a {view.GetType().Name}");
        }

        // The views on screen: visible ones, a pager's current page, a drawer only while open.
        static IEnumerable<View> Visible(View view)
        {
            if (view.Visibility != ViewStates.Visible) yield break;
            yield return view;
            foreach (var child in Children(view))
                foreach (var v in Visible(child)) yield return v;
        }

        static IEnumerable<View> Children(View view) => view switch
        {
            ViewPager pager => pager.CurrentPage is View page ? new[] { page } : new View[0],
            DrawerLayout drawer => drawer.open ? drawer.children : drawer.children.Take(1),
            AdapterView _ => new View[0],
            ViewGroup group => group.children,
            _ => new View[0],
        };

        string Screen(string error) => looper.Invoke(() =>
        {
            var sb = new StringBuilder();
            if (error != null) sb.AppendLine("error: " + error);
            var top = ActivityThread.Top;
            if (top == null) sb.AppendLine("activity: none (the app is closed)");
            else
            {
                sb.AppendLine("activity: " + top.GetType().Name);
                var bar = (top as AppCompatActivity)?.SupportActionBar;
                sb.AppendLine("title: " + (bar != null ? bar.Title : top.Title));
                if (!string.IsNullOrEmpty(bar?.Subtitle)) sb.AppendLine("subtitle: " + bar.Subtitle);
                Menu menu = null;
                try { menu = top.PrepareOptionsMenu(); } catch (Exception e) { looper.Crash(e); }
                var shown = menu?.items.Where(i => i.visible).Select(Label).ToList();
                if (shown?.Count > 0) sb.AppendLine("menu: " + string.Join(", ", shown));
                foreach (var child in top.content.children) Print(sb, child, 0);
                if (top.contextMenu != null)
                {
                    sb.AppendLine("context menu: " + top.contextMenu.headerTitle);
                    foreach (var item in top.contextMenu.items.Where(i => i.visible)) sb.AppendLine("  " + Label(item));
                }
            }
            lock (ActivityThread.Dialogs)
                foreach (var d in ActivityThread.Dialogs)
                {
                    sb.AppendLine("dialog: " + d.title);
                    if (d.message != null) sb.AppendLine("  message: " + string.Join("\n    ", d.message.TrimEnd().Split('\n').Select(l => l.TrimEnd('\r'))));
                    var entries = (d.items ?? new string[0]).Concat(d.buttons.Select(b => b.text)).ToList();
                    for (var i = 0; i < entries.Count; i++) sb.AppendLine($"  [{i}] {entries[i]}");
                }
            lock (ActivityThread.Toasts)
            {
                foreach (var t in ActivityThread.Toasts) sb.AppendLine("toast: " + t);
                ActivityThread.Toasts.Clear();
            }
            lock (looper.Crashes)
            {
                foreach (var c in looper.Crashes) sb.AppendLine("crash: " + c);
                looper.Crashes.Clear();
            }
            return sb.ToString();
        });

        static string Label(MenuItem item) => (ResourceTable.IdName(item.ItemId) ?? item.ItemId.ToString()) + " " + Quote(item.title);

        static string Quote(string s) => "\"" + s + "\"";

        void Print(StringBuilder sb, View view, int depth)
        {
            if (view.Visibility != ViewStates.Visible) return;
            var line = Describe(view);
            if (line != null) sb.Append(' ', depth++ * 2).AppendLine(line);
            if (view is ListView list && list.Adapter != null)
                for (var i = 0; i < list.Adapter.Count; i++)
                    sb.Append(' ', depth * 2).AppendLine($"[{i}] {RowText(list.Adapter.GetView(i, null, list))}{(list.Adapter.IsEnabled(i) ? "" : " (header)")}");
            foreach (var child in Children(view)) Print(sb, child, depth);
        }

        static string Describe(View view)
        {
            var name = ResourceTable.IdName(view.Id) ?? "-";
            var parts = new List<string> { name, view.GetType().Name };
            switch (view)
            {
                case CheckBox box:
                    parts.Add(Quote(box.Text));
                    parts.Add(box.Checked ? "[x]" : "[ ]");
                    break;
                case TextView text:
                    parts.Add(Quote(text.Text));
                    if (text.Text == "" && text.hint != null) parts.Add("hint " + Quote(text.hint));
                    if (text.rightDrawable != 0) parts.Add("icon " + ResourceTable.IdName(text.rightDrawable));
                    break;
                case ImageView image:
                    if (image.bitmap != null) parts.Add($"bitmap {image.bitmap.Width}x{image.bitmap.Height}" + (image.bitmap.comment != null ? $" ({image.bitmap.comment})" : ""));
                    else if (image.image != 0) parts.Add("image " + (ResourceTable.IdName(image.image) ?? image.image.ToString()));
                    break;
                case Spinner spinner:
                    var choices = Enumerable.Range(0, spinner.Count).Select(i => RowText(spinner.Adapter.GetView(i, null, spinner))).ToList();
                    parts.Add(spinner.SelectedItemPosition < 0 ? "nothing selected" : $"selected {spinner.SelectedItemPosition} {Quote(choices[spinner.SelectedItemPosition])}");
                    parts.Add("of: " + string.Join(" | ", choices));
                    break;
                case ListView list:
                    parts.Add(list.Count + " rows");
                    break;
                case ViewPager pager:
                    parts.Add($"page {pager.CurrentItem} of {pager.Adapter?.Count ?? 0}");
                    break;
                case DrawerLayout drawer:
                    parts.Add(drawer.open ? "drawer open" : "drawer closed");
                    break;
                case Toolbar toolbar:
                    if (!string.IsNullOrEmpty(toolbar.Title)) parts.Add(Quote(toolbar.Title));
                    break;
                case ViewGroup _ when name == "-":
                    return null;
            }
            if (!view.Enabled) parts.Add("(disabled)");
            return string.Join(" ", parts);
        }

        // A list or spinner row as its adapter renders it: the texts of its visible text views.
        static string RowText(View row) => string.Join(" | ", Visible(row).OfType<TextView>().Select(t => t.Text));
    }
}
