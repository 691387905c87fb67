// Stands in for Android.Views: views that hold their state (no drawing; an attached view has the
// phone screen's size), view groups, inflaters, menus, the view tree observer and key events.
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Util;

namespace Android.Views
{
    public enum ViewStates { Visible = 0, Invisible = 4, Gone = 8 }
    public enum KeyEventActions { Down = 0, Up = 1 }
    public enum Keycode { Enter = 66 }
    public enum WindowFeatures { Progress = 2, IndeterminateProgress = 5 }
    public enum GravityFlags { Start = 8388611 }
    public enum TextAlignment { Inherit = 0, ViewEnd = 6 }

    [Flags]
    public enum ShowAsAction { Never = 0, IfRoom = 1, Always = 2 }

    public class KeyEvent : Java.Lang.Object
    {
        public KeyEvent(KeyEventActions action, Keycode code) { Action = action; KeyCode = code; }
        public KeyEventActions Action { get; }
        public Keycode KeyCode { get; }
    }

    public class View : Java.Lang.Object
    {
        internal const int ScreenWidth = 1080, ScreenHeight = 1920;
        internal static View focused;
        internal Activity window;
        internal IOnCreateContextMenuListener contextMenuListener;
        readonly Dictionary<int, Java.Lang.Object> tags = new Dictionary<int, Java.Lang.Object>();
        readonly Binder token = new Binder();

        public View(Context context) : this(context, null) { }

        public View(Context context, IAttributeSet attrs)
        {
            Context = context;
            if (attrs is AttributeSet a)
            {
                Id = a.Id;
                Visibility = a.Visibility;
                Enabled = a.Get("enabled") != "false";
            }
        }

        public Context Context { get; }
        public int Id { get; set; } = -1;
        public ViewStates Visibility { get; set; }
        public bool Enabled { get; set; } = true;
        public bool Clickable { get; set; }
        public TextAlignment TextAlignment { get; set; }
        public ViewGroup Parent { get; internal set; }

        internal Activity Window
        {
            get
            {
                var v = this;
                while (v.Parent != null) v = v.Parent;
                return v.window != null && !v.window.destroyed ? v.window : null;
            }
        }

        /// <summary>
        /// Any attached view, whatever its layout, reports the full screen size, and a detached one
        /// reports 0.
        /// </summary>
        public int Width => Window != null ? ScreenWidth : 0;
        public int Height => Window != null ? ScreenHeight : 0;
        /// <summary>
        /// Every view returns the one process-wide observer, so listeners from any window get every
        /// global layout dispatch, whereas Android gives each window its own observer.
        /// </summary>
        public ViewTreeObserver ViewTreeObserver => ViewTreeObserver.Global;
        public IBinder WindowToken => Window != null ? token : null;

        public event EventHandler Click;
        public event EventHandler<KeyEventArgs> KeyPress;
        public event EventHandler<FocusChangeEventArgs> FocusChange;

        public virtual bool PerformClick()
        {
            if (Click == null) return false;
            Click(this, EventArgs.Empty);
            return true;
        }

        internal bool DispatchKeyEvent(KeyEvent e)
        {
            if (KeyPress == null) return false;
            var args = new KeyEventArgs(true, e.KeyCode, e);
            KeyPress(this, args);
            return args.Handled;
        }

        public T FindViewById<T>(int id) where T : View => (T)FindViewTraversal(id);

        internal virtual View FindViewTraversal(int id) => Id == id ? this : null;

        public void SetTag(int key, Java.Lang.Object tag) => tags[key] = tag;
        public Java.Lang.Object GetTag(int key) => tags.TryGetValue(key, out var t) ? t : null;

        /// <summary>
        /// Any view takes focus and gets true, even one that is gone or not focusable, for which
        /// Android's requestFocus returns false.
        /// </summary>
        public bool RequestFocus()
        {
            if (focused == this) return true;
            var old = focused;
            focused = this;
            old?.FocusChange?.Invoke(old, new FocusChangeEventArgs(false));
            FocusChange?.Invoke(this, new FocusChangeEventArgs(true));
            return true;
        }

        public void ClearFocus()
        {
            if (focused != this) return;
            focused = null;
            FocusChange?.Invoke(this, new FocusChangeEventArgs(false));
        }

        public class KeyEventArgs : EventArgs
        {
            public KeyEventArgs(bool handled, Keycode keyCode, KeyEvent e) { Handled = handled; KeyCode = keyCode; Event = e; }
            public bool Handled { get; set; }
            public Keycode KeyCode { get; }
            public KeyEvent Event { get; }
        }

        public class FocusChangeEventArgs : EventArgs
        {
            public FocusChangeEventArgs(bool hasFocus) { HasFocus = hasFocus; }
            public bool HasFocus { get; }
        }

        public interface IOnCreateContextMenuListener
        {
            void OnCreateContextMenu(IContextMenu menu, View v, IContextMenuContextMenuInfo menuInfo);
        }
    }

    public class ViewGroup : View
    {
        internal readonly List<View> children = new List<View>();

        public ViewGroup(Context context) : base(context) { }
        public ViewGroup(Context context, IAttributeSet attrs) : base(context, attrs) { }

        public void AddView(View child)
        {
            if (child.Parent != null) throw new InvalidOperationException("The specified child already has a parent. You must call removeView() on the child's parent first.");
            child.Parent = this;
            children.Add(child);
        }

        public void RemoveView(View view)
        {
            if (children.Remove(view)) view.Parent = null;
        }

        internal void RemoveAllViews()
        {
            foreach (var child in children) child.Parent = null;
            children.Clear();
        }

        internal override View FindViewTraversal(int id)
        {
            if (Id == id) return this;
            foreach (var child in children)
            {
                var found = child.FindViewTraversal(id);
                if (found != null) return found;
            }
            return null;
        }
    }

    public class LayoutInflater : Java.Lang.Object
    {
        readonly Context context;
        internal LayoutInflater(Context context) { this.context = context; }

        public View Inflate(int resource, ViewGroup root, bool attachToRoot) => ResourceTable.Inflate(context, resource, root, attachToRoot);
    }

    public class MenuInflater : Java.Lang.Object
    {
        internal MenuInflater(Context context) { }

        public void Inflate(int menuRes, IMenu menu) => ResourceTable.InflateMenu(menuRes, menu);
    }

    public interface IMenu
    {
        IMenuItem Add(int groupId, int itemId, int order, string title);
        IMenuItem FindItem(int id);
        void RemoveItem(int id);
        void Clear();
    }

    public interface IContextMenu : IMenu
    {
        IContextMenu SetHeaderTitle(string title);
    }

    public interface IMenuItem
    {
        int ItemId { get; }
        IContextMenuContextMenuInfo MenuInfo { get; }
        IMenuItem SetIcon(int iconRes);
        IMenuItem SetVisible(bool visible);
        void SetShowAsAction(ShowAsAction actionEnum);
    }

    public interface IContextMenuContextMenuInfo { }

    internal sealed class Menu : Java.Lang.Object, IContextMenu
    {
        internal readonly List<MenuItem> items = new List<MenuItem>();
        internal string headerTitle;

        /// <summary>
        /// The group id and order are dropped, so items stay in insertion order, where Android
        /// sorts them by order.
        /// </summary>
        public IMenuItem Add(int groupId, int itemId, int order, string title)
        {
            var item = new MenuItem { ItemId = itemId, title = title };
            items.Add(item);
            return item;
        }

        public IMenuItem FindItem(int id) => items.FirstOrDefault(i => i.ItemId == id);
        /// <summary>
        /// Every item with the id is removed, whereas Android's removeItem removes only the first.
        /// </summary>
        public void RemoveItem(int id) => items.RemoveAll(i => i.ItemId == id);
        public void Clear() => items.Clear();

        public IContextMenu SetHeaderTitle(string title)
        {
            headerTitle = title;
            return this;
        }
    }

    internal sealed class MenuItem : Java.Lang.Object, IMenuItem
    {
        internal string title;
        internal bool visible = true;
        public int ItemId { get; internal set; }
        public IContextMenuContextMenuInfo MenuInfo { get; internal set; }
        /// <summary>
        /// The icon here and the show-as-action setting below are ignored; Android uses them to
        /// draw the item.
        /// </summary>
        public IMenuItem SetIcon(int iconRes) => this;

        public IMenuItem SetVisible(bool visible)
        {
            this.visible = visible;
            return this;
        }

        public void SetShowAsAction(ShowAsAction actionEnum) { }
    }

    public sealed class ViewTreeObserver : Java.Lang.Object
    {
        internal static readonly ViewTreeObserver Global = new ViewTreeObserver();
        readonly List<IOnGlobalLayoutListener> listeners = new List<IOnGlobalLayoutListener>();

        public void AddOnGlobalLayoutListener(IOnGlobalLayoutListener listener)
        {
            lock (listeners) listeners.Add(listener);
        }

        public void RemoveOnGlobalLayoutListener(IOnGlobalLayoutListener victim)
        {
            lock (listeners) listeners.Remove(victim);
        }

        internal void DispatchGlobalLayout()
        {
            IOnGlobalLayoutListener[] copy;
            lock (listeners) copy = listeners.ToArray();
            foreach (var l in copy) l.OnGlobalLayout();
        }

        public interface IOnGlobalLayoutListener
        {
            void OnGlobalLayout();
        }
    }
}

namespace Android.Views.InputMethods
{
    public enum ShowFlags { Implicit = 1 }
    public enum HideSoftInputFlags { None = 0 }

    public class InputMethodManager : Java.Lang.Object
    {
        /// <summary>
        /// No keyboard exists: both calls do nothing and return true whatever view or token they
        /// get, whereas Android's calls can return false.
        /// </summary>
        public bool ShowSoftInput(View view, ShowFlags flags) => true;
        public bool HideSoftInputFromWindow(IBinder windowToken, HideSoftInputFlags flags) => true;
    }
}

namespace Android.Views.Animations
{
    public class Animation : Java.Lang.Object { }
}
