// Stands in for Android.App: activities with their lifecycle, the application context, services,
// dialogs, and the system side that starts and finishes activities on the UI thread (ActivityThread).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Android.Content;
using Android.OS;
using Android.Views;
using Android.Widget;

namespace Android.App
{
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class ActivityAttribute : Attribute
    {
        public string Label { get; set; }
        public string Icon { get; set; }
        public string Theme { get; set; }
        public bool NoHistory { get; set; }
        public bool MainLauncher { get; set; }
    }

    [AttributeUsage(AttributeTargets.Class)]
    public sealed class ServiceAttribute : Attribute { }

    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
    public sealed class IntentFilterAttribute : Attribute
    {
        public IntentFilterAttribute(string[] actions) { Actions = actions; }
        public string[] Actions { get; }
    }

    public class Application : Context
    {
        public static Context Context { get; internal set; }
    }

    public class Service : Context
    {
        public virtual void OnCreate() { }
    }

    public class Activity : Context
    {
        internal const int Created = 1, Started = 2, Resumed = 3;
        internal int state;
        internal bool stopped, destroyed, finishing;
        internal readonly FrameLayout content;
        internal Menu optionsMenu, contextMenu;
        FragmentManager fragments;
        string title;

        public Activity()
        {
            content = new FrameLayout(this) { window = this };
            var label = GetType().GetCustomAttribute<ActivityAttribute>()?.Label;
            title = label == null ? ActivityThread.Label : ResourceTable.Text(label);
        }

        public Intent Intent { get; set; }
        public bool IsFinishing => finishing;
        /// <summary>
        /// BaseContext here is the application context, unlike Android, where an activity's base
        /// context is a context of its own that is not the Application.
        /// </summary>
        public Context BaseContext => Application.Context;
        public FragmentManager FragmentManager => fragments ??= new FragmentManager(this, null);
        public LayoutInflater LayoutInflater => new LayoutInflater(this);
        public virtual MenuInflater MenuInflater => new MenuInflater(this);
        public View CurrentFocus => View.focused != null && View.focused.Window == this ? View.focused : null;

        public string Title
        {
            get => title;
            set { title = value; OnTitleChanged(value); }
        }

        internal virtual void OnTitleChanged(string value) { }

        protected virtual void OnCreate(Bundle savedInstanceState) { }
        protected virtual void OnStart() { }
        protected virtual void OnRestart() { }
        protected virtual void OnPostCreate(Bundle savedInstanceState) { }
        protected virtual void OnResume() { }
        protected virtual void OnPause() { }
        protected virtual void OnStop() { }
        protected virtual void OnDestroy() { }
        protected virtual void OnSaveInstanceState(Bundle outState) => FragmentManager.SaveState();

        public virtual void OnBackPressed()
        {
            if (!FragmentManager.PopBackStackImmediate()) Finish();
        }

        public virtual bool OnCreateOptionsMenu(IMenu menu) => true;
        public virtual bool OnPrepareOptionsMenu(IMenu menu) => true;
        public virtual bool OnOptionsItemSelected(IMenuItem item) => false;
        public virtual bool OnContextItemSelected(IMenuItem item) => false;

        public void SetContentView(int layoutResID)
        {
            content.RemoveAllViews();
            ResourceTable.Inflate(this, layoutResID, content, true);
        }

        public T FindViewById<T>(int id) where T : View => (T)content.FindViewTraversal(id);

        public void StartActivity(Type type) => StartActivity(new Intent(this, type));
        public void StartActivity(Intent intent) => ActivityThread.StartActivity(intent);

        public virtual void Finish()
        {
            finishing = true;
            ActivityThread.Post(() => ActivityThread.FinishNow(this));
        }

        public void RunOnUiThread(Action action) => ActivityThread.RunOnUiThread(action);

        internal void PerformCreate()
        {
            FragmentManager.DispatchState(FragmentManager.Created);
            // OnCreate always gets a null bundle in this stub, so the state saved by
            // OnSaveInstanceState never comes back; Android passes the saved bundle when it
            // recreates an activity.
            OnCreate(null);
            state = Created;
            FragmentManager.DispatchState(FragmentManager.ViewCreated);
        }

        internal void OnPostCreateInternal() => OnPostCreate(null);

        internal void PerformStart()
        {
            if (state >= Started) return;
            if (stopped) OnRestart();
            stopped = false;
            FragmentManager.ExecPendingActions();
            OnStart();
            state = Started;
            FragmentManager.DispatchState(FragmentManager.Started);
        }

        internal void PerformResume()
        {
            if (state >= Resumed) return;
            PerformStart();
            FragmentManager.ExecPendingActions();
            OnResume();
            state = Resumed;
            FragmentManager.DispatchState(FragmentManager.Resumed);
        }

        internal void PerformPause()
        {
            if (state < Resumed) return;
            FragmentManager.DispatchState(FragmentManager.Started);
            OnPause();
            state = Started;
        }

        internal void PerformStop()
        {
            if (state < Started) return;
            if (!finishing) OnSaveInstanceState(new Bundle());
            FragmentManager.DispatchState(FragmentManager.ViewCreated);
            OnStop();
            stopped = true;
            state = Created;
        }

        internal void PerformDestroy()
        {
            PerformPause();
            PerformStop();
            FragmentManager.DispatchState(0);
            OnDestroy();
            destroyed = true;
            state = 0;
            ActivityThread.DismissDialogs(this);
        }

        // The menu the action bar shows: created and prepared again each time it is looked at.
        internal Menu PrepareOptionsMenu()
        {
            var menu = new Menu();
            if (OnCreateOptionsMenu(menu)) OnPrepareOptionsMenu(menu);
            return optionsMenu = menu;
        }

        internal bool PerformContextItemSelected(IMenuItem item) => OnContextItemSelected(item) || FragmentManager.DispatchContextItemSelected(item);
    }

    public class Dialog : Java.Lang.Object
    {
        internal readonly Context owner;
        internal string title, message;
        internal string[] items;
        internal EventHandler<DialogClickEventArgs> itemsHandler;
        internal readonly List<(string text, int which, EventHandler<DialogClickEventArgs> handler)> buttons = new List<(string, int, EventHandler<DialogClickEventArgs>)>();
        internal bool cancelable = true;

        public Dialog(Context context) { owner = context; }

        public void SetTitle(string title) => this.title = title;
        public void Show() => ActivityThread.ShowDialog(this);
        public void Dismiss() => ActivityThread.HideDialog(this);
        /// <summary>
        /// Hide does the same as Dismiss in this stub and drops the dialog from the shown list,
        /// unlike Android, where Hide keeps the dialog so that a later Show can bring it back.
        /// </summary>
        public void Hide() => ActivityThread.HideDialog(this);

        // The device's press on entry n: the items first, then the buttons.
        internal void Press(int n)
        {
            var count = items?.Length ?? 0;
            if (n < count) itemsHandler?.Invoke(this, new DialogClickEventArgs(n));
            else buttons[n - count].handler?.Invoke(this, new DialogClickEventArgs(buttons[n - count].which));
            Dismiss();
        }
    }

    public class ProgressDialog : Dialog
    {
        public ProgressDialog(Context context) : base(context) { }
        public void SetMessage(string message) => this.message = message;
    }

    // The system side: the UI thread, the activity stack, toasts, dialogs and the device's log.
    internal static class ActivityThread
    {
        internal static Looper Looper;
        internal static string DataDir, Package, VersionName = "1.0", Label;
        internal static readonly List<Activity> Stack = new List<Activity>();
        internal static readonly List<Dialog> Dialogs = new List<Dialog>();
        internal static readonly List<string> Toasts = new List<string>();
        static HttpWatch http;
        static readonly object logLock = new object();

        internal static void Start(Assembly app, string dataDir)
        {
            DataDir = dataDir ?? Environment.GetEnvironmentVariable("RALNELOR_DEVICE_DATA") ?? Path.Combine(Path.GetTempPath(), "ralnelor-device");
            var files = Path.Combine(DataDir, "files");
            Directory.CreateDirectory(files);
            // The app's own folder (Environment.SpecialFolder.Personal, as on a phone).
            Environment.SetEnvironmentVariable("XDG_DOCUMENTS_DIR", files);
            ResourceTable.Init(app);
            var manifest = Path.Combine(Path.GetDirectoryName(app.Location), "AndroidManifest.xml");
            XNamespace android = ResourceTable.AndroidNs;
            var root = File.Exists(manifest) ? XDocument.Load(manifest).Root : new XElement("manifest");
            Package = (string)root.Attribute("package") ?? app.GetName().Name;
            // A manifest without a versionName leaves the fixed "1.0" in this stub, so
            // GetPackageInfo reports "1.0" where Android would report no version name.
            VersionName = (string)root.Attribute(android + "versionName") ?? VersionName;
            Label = ResourceTable.Text((string)root.Element("application")?.Attribute(android + "label") ?? Package);
            Application.Context = new Application();
            Looper = new Looper { Traversal = Traverse };
            http = new HttpWatch(Looper);
        }

        internal static void Stop()
        {
            Looper.Quit();
            http.Dispose();
        }

        internal static Activity Top => Stack.LastOrDefault();

        internal static void Log(string line)
        {
            lock (logLock)
                File.AppendAllText(Path.Combine(DataDir, "device.log"), DateTime.Now.ToString("HH:mm:ss.fff ") + line + Environment.NewLine);
        }

        internal static void Post(Action action) => Looper.PostAction(action);

        internal static void RunOnUiThread(Action action)
        {
            if (Looper.IsCurrentThread) action();
            else Looper.PostAction(action);
        }

        internal static void StartActivity(Intent intent) => Post(() => Launch(intent));

        static void Launch(Intent intent)
        {
            var prev = Top;
            if ((intent.Flags & ActivityFlags.ClearTop) != 0)
            {
                var i = Stack.FindLastIndex(a => a.GetType() == intent.Component);
                if (i >= 0) foreach (var a in Stack.Skip(i)) a.finishing = true;
            }
            prev?.PerformPause();
            var next = (Activity)Activator.CreateInstance(intent.Component, true);
            next.Intent = intent;
            Stack.Add(next);
            next.PerformCreate();
            // An activity that finishes in OnCreate is never started.
            if (!next.finishing)
            {
                next.PerformStart();
                next.OnPostCreateInternal();
                next.PerformResume();
            }
            foreach (var a in Stack.Where(a => a != next).ToList())
            {
                if (a.finishing || a.GetType().GetCustomAttribute<ActivityAttribute>()?.NoHistory == true) Destroy(a);
                else if (a == prev && !next.finishing) prev.PerformStop();
            }
        }

        internal static void FinishNow(Activity activity)
        {
            if (activity.destroyed || !Stack.Contains(activity)) return;
            if (activity != Top) { Destroy(activity); return; }
            activity.PerformPause();
            Stack.Remove(activity);
            var next = Top;
            next?.PerformResume();
            Destroy(activity);
        }

        static void Destroy(Activity activity)
        {
            Stack.Remove(activity);
            activity.PerformDestroy();
        }

        // The layout pass after UI work: pagers fill their pages, spinners report a changed
        // selection, and the global layout listeners hear of it.
        static void Traverse()
        {
            var top = Top;
            if (top == null || top.destroyed) return;
            Layout(top.content);
            Android.Views.ViewTreeObserver.Global.DispatchGlobalLayout();
        }

        static void Layout(View view)
        {
            if (view.Visibility == ViewStates.Gone) return;
            if (view is Android.Support.V4.View.ViewPager pager) pager.Layout();
            if (view is Spinner spinner) spinner.CheckSelectionChanged();
            if (view is ViewGroup group) foreach (var child in group.children.ToList()) Layout(child);
        }

        internal static void ShowToast(string text)
        {
            lock (Toasts) Toasts.Add(text);
        }

        internal static void ShowDialog(Dialog dialog)
        {
            lock (Dialogs) if (!Dialogs.Contains(dialog)) Dialogs.Add(dialog);
        }

        internal static void HideDialog(Dialog dialog)
        {
            lock (Dialogs) Dialogs.Remove(dialog);
        }

        internal static void DismissDialogs(Activity activity)
        {
            lock (Dialogs) Dialogs.RemoveAll(d => d.owner == activity);
        }
    }
}
