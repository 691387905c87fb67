// Stands in for Android.Widget: text views, buttons, images, lists and spinners fed by adapters,
// layouts and toasts (recorded for the device's screen).
using System;
using System.Collections.Generic;
using Android.App;
using Android.Content;
using Android.Graphics;
using Android.Graphics.Drawables;
using Android.Text;
using Android.Util;
using Android.Views;

namespace Android.Widget
{
    public class TextView : View
    {
        string text = "";
        readonly List<ITextWatcher> watchers = new List<ITextWatcher>();
        internal readonly string hint;
        internal int rightDrawable;

        public TextView(Context context) : this(context, null) { }

        public TextView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            text = (attrs as AttributeSet)?.Text ?? "";
            hint = (attrs as AttributeSet)?.Hint;
        }

        public enum BufferType { Normal, Spannable, Editable }

        public string Text
        {
            get => text;
            // Each watcher gets its three calls in turn before the next watcher starts, whereas
            // Android first calls beforeTextChanged on every watcher, then onTextChanged on every
            // one, then afterTextChanged.
            set
            {
                var old = text;
                text = value ?? "";
                var now = new Editable(text);
                foreach (var w in watchers.ToArray())
                {
                    w.BeforeTextChanged(new Editable(old), 0, old.Length, text.Length);
                    w.OnTextChanged(now, 0, old.Length, text.Length);
                    w.AfterTextChanged(now);
                }
            }
        }

        public Typeface Typeface { get; set; }
        public void SetText(Java.Lang.ICharSequence text, BufferType type) => Text = text?.ToString();
        /// <summary>
        /// The color is ignored in this stub, unlike Android, which sets it on the text.
        /// </summary>
        public void SetTextColor(Color color) { }
        /// <summary>
        /// Only the right drawable is kept; left, top and bottom are dropped here, unlike Android,
        /// which draws all four.
        /// </summary>
        public void SetCompoundDrawablesWithIntrinsicBounds(int left, int top, int right, int bottom) => rightDrawable = right;
        public void SetCompoundDrawables(Drawable left, Drawable top, Drawable right, Drawable bottom) => rightDrawable = right?.resource ?? 0;
        public void AddTextChangedListener(ITextWatcher watcher) => watchers.Add(watcher);
    }

    public class EditText : TextView
    {
        public EditText(Context context) : base(context) { }
        public EditText(Context context, IAttributeSet attrs) : base(context, attrs) { }
    }

    public class Button : TextView
    {
        public Button(Context context) : base(context) { }
        public Button(Context context, IAttributeSet attrs) : base(context, attrs) { }
    }

    public class CheckBox : Button
    {
        public CheckBox(Context context) : base(context) { }
        public CheckBox(Context context, IAttributeSet attrs) : base(context, attrs) { Checked = (attrs as AttributeSet)?.Get("checked") == "true"; }

        public bool Checked { get; set; }

        /// <summary>
        /// Always returns true in this stub, whereas Android returns whether a click listener
        /// handled the click.
        /// </summary>
        public override bool PerformClick()
        {
            Checked = !Checked;
            base.PerformClick();
            return true;
        }
    }

    public class ImageView : View
    {
        internal int image;
        internal Bitmap bitmap;

        public ImageView(Context context) : base(context) { }
        public ImageView(Context context, IAttributeSet attrs) : base(context, attrs) { image = (attrs as AttributeSet)?.Src ?? 0; }

        public void SetImageResource(int resId) { image = resId; bitmap = null; }
        public void SetImageBitmap(Bitmap bm) { bitmap = bm; image = 0; }
        public void SetImageDrawable(Drawable drawable) { image = drawable?.resource ?? 0; bitmap = null; }
    }

    public class ImageButton : ImageView
    {
        public ImageButton(Context context) : base(context) { }
        public ImageButton(Context context, IAttributeSet attrs) : base(context, attrs) { }
    }

    public class ProgressBar : View
    {
        public ProgressBar(Context context) : base(context) { }
        public ProgressBar(Context context, IAttributeSet attrs) : base(context, attrs) { }
    }

    public class FrameLayout : ViewGroup
    {
        public FrameLayout(Context context) : base(context) { }
        public FrameLayout(Context context, IAttributeSet attrs) : base(context, attrs) { }
    }

    public class LinearLayout : ViewGroup
    {
        public LinearLayout(Context context) : base(context) { }
        public LinearLayout(Context context, IAttributeSet attrs) : base(context, attrs) { }
    }

    public class TableRow : LinearLayout
    {
        public TableRow(Context context) : base(context) { }
        public TableRow(Context context, IAttributeSet attrs) : base(context, attrs) { }
    }

    public interface IAdapter
    {
        int Count { get; }
        Java.Lang.Object GetItem(int position);
        long GetItemId(int position);
        View GetView(int position, View convertView, ViewGroup parent);
    }

    public interface IListAdapter : IAdapter
    {
        bool AreAllItemsEnabled();
        bool IsEnabled(int position);
    }

    public interface ISpinnerAdapter : IAdapter { }

    public abstract class BaseAdapter : Java.Lang.Object, IListAdapter, ISpinnerAdapter
    {
        public abstract int Count { get; }
        public abstract Java.Lang.Object GetItem(int position);
        public abstract long GetItemId(int position);
        public abstract View GetView(int position, View convertView, ViewGroup parent);
        public virtual bool AreAllItemsEnabled() => true;
        public virtual bool IsEnabled(int position) => true;
        /// <summary>
        /// Notifies nobody in this stub, unlike Android, which tells the adapter's registered
        /// observers to refresh.
        /// </summary>
        public void NotifyDataSetChanged() { }
    }

    public abstract class BaseAdapter<T> : BaseAdapter
    {
        public abstract T this[int position] { get; }
        public override Java.Lang.Object GetItem(int position) => throw new NotSupportedException(GetType().Name + " has no GetItem: use its indexer");
    }

    public class ArrayAdapter : BaseAdapter
    {
        readonly Context context;
        readonly int resource;
        readonly string[] items;

        ArrayAdapter(Context context, int resource, string[] items)
        {
            this.context = context;
            this.resource = resource;
            this.items = items;
        }

        public static ArrayAdapter CreateFromResource(Context context, int textArrayResId, int textViewResId) =>
            new ArrayAdapter(context, textViewResId, ResourceTable.StringArray(textArrayResId));

        /// <summary>
        /// The resource is ignored here, unlike Android, which inflates it for the drop-down rows.
        /// </summary>
        public void SetDropDownViewResource(int resource) { }
        public override int Count => items.Length;
        public override Java.Lang.Object GetItem(int position) => items[position];
        public override long GetItemId(int position) => position;

        public override View GetView(int position, View convertView, ViewGroup parent)
        {
            var view = convertView ?? ResourceTable.Inflate(context, resource, parent, false);
            var text = view as TextView ?? view.FindViewById<TextView>(Android.Resource.Id.Text1);
            text.Text = items[position];
            return view;
        }
    }

    public abstract class AdapterView : ViewGroup
    {
        protected AdapterView(Context context, IAttributeSet attrs) : base(context, attrs) { }

        internal abstract IAdapter RawAdapter { get; }

        public event EventHandler<ItemClickEventArgs> ItemClick;
        public event EventHandler<ItemSelectedEventArgs> ItemSelected;

        public int Count => RawAdapter?.Count ?? 0;
        /// <summary>
        /// Every row counts as visible here, unlike Android, where only the rows on the screen do.
        /// </summary>
        public int FirstVisiblePosition => 0;
        public int LastVisiblePosition => Count - 1;
        public int SelectedItemPosition { get; internal set; } = -1;
        public Java.Lang.Object GetItemAtPosition(int position) => RawAdapter?.GetItem(position);

        public bool PerformItemClick(View view, int position, long id)
        {
            if (ItemClick == null) return false;
            ItemClick(this, new ItemClickEventArgs(this, view, position, id));
            return true;
        }

        /// <summary>
        /// The view passed is null in this stub, where Android passes the selected row's view.
        /// </summary>
        internal void RaiseItemSelected(int position) =>
            ItemSelected?.Invoke(this, new ItemSelectedEventArgs(this, null, position, RawAdapter.GetItemId(position)));

        public class ItemClickEventArgs : EventArgs
        {
            public ItemClickEventArgs(AdapterView parent, View view, int position, long id) { Parent = parent; View = view; Position = position; Id = id; }
            public AdapterView Parent { get; }
            public View View { get; }
            public int Position { get; }
            public long Id { get; }
        }

        public class ItemSelectedEventArgs : EventArgs
        {
            public ItemSelectedEventArgs(AdapterView parent, View view, int position, long id) { Parent = parent; View = view; Position = position; Id = id; }
            public AdapterView Parent { get; }
            public View View { get; }
            public int Position { get; }
            public long Id { get; }
        }

        public class AdapterContextMenuInfo : Java.Lang.Object, IContextMenuContextMenuInfo
        {
            public AdapterContextMenuInfo(View targetView, int position, long id) { TargetView = targetView; Position = position; Id = id; }
            public View TargetView { get; }
            public int Position { get; }
            public long Id { get; }
        }
    }

    public enum ScrollState { Idle = 0, TouchScroll = 1, Fling = 2 }

    public abstract class AbsListView : AdapterView
    {
        protected AbsListView(Context context, IAttributeSet attrs) : base(context, attrs) { }

        public event EventHandler<ScrollStateChangedEventArgs> ScrollStateChanged;

        // The device's scroll to the end: a touch scroll, then the list comes to rest.
        internal void Scroll()
        {
            ScrollStateChanged?.Invoke(this, new ScrollStateChangedEventArgs(this, ScrollState.TouchScroll));
            ScrollStateChanged?.Invoke(this, new ScrollStateChangedEventArgs(this, ScrollState.Idle));
        }

        public class ScrollStateChangedEventArgs : EventArgs
        {
            public ScrollStateChangedEventArgs(AbsListView view, ScrollState scrollState) { View = view; ScrollState = scrollState; }
            public AbsListView View { get; }
            public ScrollState ScrollState { get; }
        }
    }

    public class ListView : AbsListView
    {
        public ListView(Context context) : this(context, null) { }
        public ListView(Context context, IAttributeSet attrs) : base(context, attrs) { }

        public IListAdapter Adapter { get; set; }
        internal override IAdapter RawAdapter => Adapter;
        /// <summary>
        /// Both do nothing in this stub, unlike Android, which sets the row highlight and moves the
        /// selection.
        /// </summary>
        public void SetSelector(int resID) { }
        public void SetSelection(int position) { }
    }

    public class Spinner : AdapterView
    {
        ISpinnerAdapter adapter;
        int reported = -1;

        public Spinner(Context context) : this(context, null) { }
        public Spinner(Context context, IAttributeSet attrs) : base(context, attrs) { }

        public ISpinnerAdapter Adapter
        {
            get => adapter;
            set
            {
                adapter = value;
                reported = -1;
                SelectedItemPosition = value != null && value.Count > 0 ? 0 : -1;
            }
        }

        internal override IAdapter RawAdapter => adapter;
        public void SetSelection(int position) => SelectedItemPosition = position;

        // At layout, as on a phone: a selection not yet reported raises ItemSelected.
        internal void CheckSelectionChanged()
        {
            if (SelectedItemPosition == reported) return;
            reported = SelectedItemPosition;
            if (reported >= 0) RaiseItemSelected(reported);
        }
    }

    public enum ToastLength { Short = 0, Long = 1 }

    public class Toast : Java.Lang.Object
    {
        readonly string text;
        Toast(string text) { this.text = text; }

        /// <summary>
        /// Context and duration are ignored, and Show records the text instead of drawing it;
        /// Cancel does nothing, unlike Android, which hides the toast.
        /// </summary>
        public static Toast MakeText(Context context, string text, ToastLength duration) => new Toast(text);
        public void Show() => ActivityThread.ShowToast(text);
        public void Cancel() { }
    }
}
