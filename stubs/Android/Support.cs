// Stands in for the Android support libraries: v7 (AppCompatActivity and its action bar, the drawer
// toggle, AlertDialog, Toolbar), v4 (DrawerLayout, ViewPager, PagerAdapter, Fragment) and v13
// (FragmentPagerAdapter over the platform's FragmentManager).
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Util;
using Android.Views;

namespace Android.Support.V7.App
{
    using View = Android.Views.View;

    public class AppCompatActivity : Activity
    {
        public ActionBar SupportActionBar { get; private set; }

        public void SetSupportActionBar(Android.Support.V7.Widget.Toolbar toolbar)
        {
            SupportActionBar = new ActionBar(toolbar);
            toolbar.Title = Title;
        }

        public bool SupportRequestWindowFeature(int featureId) => true;
        public void SetSupportProgressBarIndeterminate(bool indeterminate) { }
        public void SetSupportProgressBarVisibility(bool visible) { }

        internal override void OnTitleChanged(string value)
        {
            if (SupportActionBar != null) SupportActionBar.Title = value;
        }
    }

    public class ActionBar : Java.Lang.Object
    {
        readonly Android.Support.V7.Widget.Toolbar toolbar;
        internal ActionBar(Android.Support.V7.Widget.Toolbar toolbar) { this.toolbar = toolbar; }

        public string Title
        {
            get => toolbar.Title;
            set => toolbar.Title = value;
        }

        public string Subtitle
        {
            get => toolbar.Subtitle;
            set => toolbar.Subtitle = value;
        }

        public void SetTitle(int resId) => Title = ResourceTable.String(resId);
        public void SetDisplayHomeAsUpEnabled(bool showHomeAsUp) { }
        public void SetHomeButtonEnabled(bool enabled) { }
    }

    public class ActionBarDrawerToggle : Java.Lang.Object, Android.Support.V4.Widget.DrawerLayout.IDrawerListener
    {
        readonly Android.Support.V4.Widget.DrawerLayout drawer;

        /// <summary>
        /// The activity, toolbar and description ids are ignored; no drawer indicator exists, so
        /// SyncState has nothing to update.
        /// </summary>
        public ActionBarDrawerToggle(Activity activity, Android.Support.V4.Widget.DrawerLayout drawerLayout, Android.Support.V7.Widget.Toolbar toolbar, int openDrawerContentDescRes, int closeDrawerContentDescRes)
        {
            drawer = drawerLayout;
        }

        // The home button opens the drawer, or closes it when open.
        public bool OnOptionsItemSelected(IMenuItem item)
        {
            if (item?.ItemId != Android.Resource.Id.Home) return false;
            if (drawer.open) drawer.CloseDrawer(drawer.Drawer);
            else drawer.OpenDrawer((int)GravityFlags.Start);
            return true;
        }

        public void SyncState() { }
        public virtual void OnDrawerClosed(View drawerView) { }
        public virtual void OnDrawerOpened(View drawerView) { }
        public virtual void OnDrawerSlide(View drawerView, float slideOffset) { }
        public virtual void OnDrawerStateChanged(int newState) { }
    }

    public class AlertDialog : Dialog
    {
        AlertDialog(Context context) : base(context) { }

        public class Builder : Java.Lang.Object
        {
            readonly AlertDialog dialog;
            public Builder(Context context) { dialog = new AlertDialog(context); }

            public Builder SetTitle(string title) { dialog.title = title; return this; }
            public Builder SetMessage(string message) { dialog.message = message; return this; }
            /// <summary>
            /// The icon is dropped, where Android shows it beside the title.
            /// </summary>
            public Builder SetIcon(int iconId) => this;
            public Builder SetCancelable(bool cancelable) { dialog.cancelable = cancelable; return this; }

            /// <summary>
            /// Each call adds another button entry, where Android's builder keeps only the last
            /// positive button.
            /// </summary>
            public Builder SetPositiveButton(string text, EventHandler<DialogClickEventArgs> handler)
            {
                dialog.buttons.Add((text, -1, handler));
                return this;
            }

            public Builder SetItems(string[] items, EventHandler<DialogClickEventArgs> handler)
            {
                dialog.items = items;
                dialog.itemsHandler = handler;
                return this;
            }

            /// <summary>
            /// Every call returns the one dialog the builder made when it was constructed, which
            /// later Set calls keep changing, whereas Android's Create makes a new dialog each
            /// time.
            /// </summary>
            public AlertDialog Create() => dialog;
        }
    }
}

namespace Android.Support.V7.Widget
{
    public class Toolbar : ViewGroup
    {
        public Toolbar(Context context) : base(context) { }
        public Toolbar(Context context, IAttributeSet attrs) : base(context, attrs) { }

        public string Title { get; set; }
        public string Subtitle { get; set; }
    }

    public sealed class ActionMenuView
    {
        public interface IOnMenuItemClickListener
        {
            bool OnMenuItemClick(IMenuItem item);
        }
    }
}

namespace Android.Support.V4.Widget
{
    using View = Android.Views.View;

    // The first child is the content; the others are drawers, shown while open.
    public class DrawerLayout : ViewGroup
    {
        IDrawerListener listener;
        internal bool open;

        public DrawerLayout(Context context) : base(context) { }
        public DrawerLayout(Context context, IAttributeSet attrs) : base(context, attrs) { }

        internal View Drawer => children.Skip(1).FirstOrDefault();

        public void SetDrawerListener(IDrawerListener listener) => this.listener = listener;

        /// <summary>
        /// The gravity is ignored, and one flag stands for all drawers. OnDrawerOpened runs at
        /// once, with no OnDrawerSlide or OnDrawerStateChanged calls, whereas Android animates the
        /// drawer and reports the slide and the state changes first.
        /// </summary>
        public void OpenDrawer(int gravity)
        {
            if (open) return;
            open = true;
            listener?.OnDrawerOpened(Drawer);
        }

        public void CloseDrawer(View drawerView)
        {
            if (!open) return;
            open = false;
            listener?.OnDrawerClosed(drawerView);
        }

        public interface IDrawerListener
        {
            void OnDrawerClosed(View drawerView);
            void OnDrawerOpened(View drawerView);
            void OnDrawerSlide(View drawerView, float slideOffset);
            void OnDrawerStateChanged(int newState);
        }
    }
}

namespace Android.Support.V4.View
{
    using View = Android.Views.View;

    public abstract class PagerAdapter : Java.Lang.Object
    {
        public abstract int Count { get; }
        public virtual Java.Lang.Object InstantiateItem(ViewGroup container, int position) => InstantiateItem((View)container, position);
        public virtual Java.Lang.Object InstantiateItem(View container, int position) => throw new NotSupportedException("Required method instantiateItem was not overridden");
        public virtual void DestroyItem(ViewGroup container, int position, Java.Lang.Object @object) => DestroyItem((View)container, position, @object);
        public virtual void DestroyItem(View container, int position, Java.Lang.Object @object) => throw new NotSupportedException("Required method destroyItem was not overridden");
        public abstract bool IsViewFromObject(View view, Java.Lang.Object @object);
        public virtual void StartUpdate(ViewGroup container) { }
        public virtual void FinishUpdate(ViewGroup container) { }
    }

    // Keeps the current page and the pages within OffscreenPageLimit of it; they are made at layout.
    public class ViewPager : ViewGroup
    {
        PagerAdapter adapter;
        int current, limit = 1;
        bool populated;
        readonly Dictionary<int, Java.Lang.Object> pages = new Dictionary<int, Java.Lang.Object>();

        public ViewPager(Context context) : base(context) { }
        public ViewPager(Context context, IAttributeSet attrs) : base(context, attrs) { }

        public event EventHandler<PageSelectedEventArgs> PageSelected;
        public event EventHandler<PageScrolledEventArgs> PageScrolled;

        public PagerAdapter Adapter
        {
            get => adapter;
            set
            {
                if (adapter != null)
                {
                    adapter.StartUpdate(this);
                    foreach (var p in pages) adapter.DestroyItem(this, p.Key, p.Value);
                    adapter.FinishUpdate(this);
                }
                pages.Clear();
                adapter = value;
                current = 0;
                populated = false;
            }
        }

        public int CurrentItem => current;

        public int OffscreenPageLimit
        {
            get => limit;
            set => limit = Math.Max(1, value);
        }

        /// <summary>
        /// smoothScroll is ignored, so a move reports one settled PageScrolled at offset 0, where
        /// Android reports a series of offsets while it scrolls.
        /// </summary>
        public void SetCurrentItem(int item, bool smoothScroll)
        {
            if (adapter == null || adapter.Count == 0) return;
            item = Math.Max(0, Math.Min(item, adapter.Count - 1));
            if (item == current && populated) return;
            var changed = item != current;
            current = item;
            if (!populated)
            {
                if (changed) PageSelected?.Invoke(this, new PageSelectedEventArgs(item));
                return;
            }
            Populate();
            if (changed) PageSelected?.Invoke(this, new PageSelectedEventArgs(item));
            PageScrolled?.Invoke(this, new PageScrolledEventArgs(item, 0, 0));
        }

        // The device's swipe to page n; at either end the pager only reports a settled scroll.
        internal void Swipe(int n)
        {
            n = Math.Max(0, Math.Min(n, adapter.Count - 1));
            if (n == current) PageScrolled?.Invoke(this, new PageScrolledEventArgs(n, 0, 0));
            else SetCurrentItem(n, true);
        }

        // At its first layout a phone's pager reports a settled scroll on the current page.
        internal void Layout()
        {
            if (populated || adapter == null) return;
            Populate();
            PageScrolled?.Invoke(this, new PageScrolledEventArgs(current, 0, 0));
        }

        void Populate()
        {
            populated = true;
            var lo = Math.Max(0, current - limit);
            var hi = Math.Min(adapter.Count - 1, current + limit);
            adapter.StartUpdate(this);
            foreach (var p in pages.Where(p => p.Key < lo || p.Key > hi).ToList())
            {
                adapter.DestroyItem(this, p.Key, p.Value);
                pages.Remove(p.Key);
            }
            foreach (var position in new[] { current }.Concat(Enumerable.Range(lo, hi - lo + 1)))
                if (!pages.ContainsKey(position)) pages[position] = adapter.InstantiateItem(this, position);
            adapter.FinishUpdate(this);
        }

        internal View CurrentPage => pages.TryGetValue(current, out var page) ? children.FirstOrDefault(c => adapter.IsViewFromObject(c, page)) : null;

        public class PageSelectedEventArgs : EventArgs
        {
            public PageSelectedEventArgs(int position) { Position = position; }
            public int Position { get; }
        }

        public class PageScrolledEventArgs : EventArgs
        {
            public PageScrolledEventArgs(int position, float positionOffset, int positionOffsetPixels) { Position = position; PositionOffset = positionOffset; PositionOffsetPixels = positionOffsetPixels; }
            public int Position { get; }
            public float PositionOffset { get; }
            public int PositionOffsetPixels { get; }
        }
    }
}

namespace Android.Support.V4.App
{
    public class Fragment : Java.Lang.Object
    {
        public virtual Android.Views.View OnCreateView(LayoutInflater inflater, ViewGroup container, Bundle savedInstanceState) => null;
    }
}

namespace Android.Support.V13.App
{
    using Fragment = Android.App.Fragment;

    // Each page is a fragment added to the given manager, detached when it leaves the pager's range.
    public abstract class FragmentPagerAdapter : Android.Support.V4.View.PagerAdapter
    {
        readonly FragmentManager manager;
        FragmentTransaction transaction;

        protected FragmentPagerAdapter(FragmentManager fm) { manager = fm; }

        public abstract Fragment GetItem(int position);

        public override Java.Lang.Object InstantiateItem(ViewGroup container, int position)
        {
            transaction ??= manager.BeginTransaction();
            var tag = "android:switcher:" + container.Id + ":" + position;
            var fragment = manager.FindFragmentByTag(tag);
            if (fragment != null) transaction.Attach(fragment);
            else transaction.Add(container, fragment = GetItem(position), tag);
            return fragment;
        }

        public override void DestroyItem(ViewGroup container, int position, Java.Lang.Object @object)
        {
            transaction ??= manager.BeginTransaction();
            transaction.Detach((Fragment)@object);
        }

        public override void FinishUpdate(ViewGroup container)
        {
            transaction?.CommitNow();
            transaction = null;
        }

        public override bool IsViewFromObject(Android.Views.View view, Java.Lang.Object @object) => ((Fragment)@object).View == view;
    }
}
