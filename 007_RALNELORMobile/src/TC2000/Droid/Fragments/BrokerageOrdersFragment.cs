/*
 * Shows the orders of the brokerage account picked in a spinner. Loading is a request and a reply:
 * loadData clears an auto-reset event, asks the broker to refresh that account's orders and waits
 * up to 10 s. Broker_OrdersUpdated, subscribed in OnStart, takes the reply, pushes the orders to
 * the list on the UI thread and sets the event. RetainInstance and a cached view keep the controls
 * and adapter across OnCreateView calls. A background loop started in OnStart wakes every 5 s and
 * stops when OnPause or OnStop cancels its token.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Android.App;
using Android.Graphics;
using Android.Content;
using Android.Graphics.Drawables;
using Android.OS;
using Android.Views;
using Android.Widget;
using RALNELOR.Mobile.TC2000.Droid.Adapters;
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.Interfaces;
using RALNELOR.Mobile.Massive;
using RALNELOR.Mobile.TC2000.Droid;
using RALNELOR.Mobile.TC2000.Droid.activities;
using RALNELOR.Mobile.TC2000.Droid.Commands;
using Microsoft.AppCenter.Crashes;
using Newtonsoft.Json;
using RALNELOR.Mobile.Massive.ViewModel;
using RALNELOR.Mobile.TC2000.Droid.Utils;

namespace RALNELOR.Mobile.TC2000.Droid.Fragments
{
    class BrokerageOrdersFragment : BaseFragment
    {
        int accountID 
        {
            get
            {
                // The account ID is stored as text in the selected spinner pair and parsed here,
                // e.g. "12" gives 12, so a spinner row must be selected.
                return Convert.ToInt32(accounts[_Account.SelectedItemPosition].i);
            }
        }

        ListView nativeList;

        LinearLayout symCol;
        LinearLayout entryCol;
        LinearLayout priceCol;
        LinearLayout unrealCol;
        TextView symColHeader;
        TextView sharesColHeader;
        TextView entryColHeader;
        TextView priceColHeader;
        TextView priceChangeColHeader;
        TextView unrealColHeader;
        TextView unrealPctColHeader;

        Task _bgTask;
        CancellationTokenSource _cancelSource;

        Toast toast;

        bool mLoadingMore;

        View _view;

        /// <summary>
        /// The first sort is "LastActivity" ascending; setSortColor has no case for that name, so
        /// its default arrow goes on the unreal header.
        /// </summary>
        OrdersColumnSort sort = new OrdersColumnSort("LastActivity", ISymbolList.SortEnum.Asc);

        /// <summary>
        /// Stamped on every scroll state change; the background loop skips refreshes until 1.5 s
        /// have passed since.
        /// </summary>
        DateTime LastScroll;

        TextView RTDate;

        BrokerageOrderAdapter adapter;

        public BrokerageOrdersFragment()
        {
        }

        string title;
        public BrokerageOrdersFragment(string title) : base()
        {
            this.title = title;
        }

        public override void OnCreate(Bundle savedInstanceState)
        {
            base.OnCreate(savedInstanceState);

        }

        TextView[] _colHeaders;
        TextView[] columnHeaders
        {
            get
            {
                // Built on first read and then kept, so it must not be read before OnCreateView
                // has found the header views, or the nulls stay cached.
                if (_colHeaders == null)
                {
                    _colHeaders = new TextView[]
                    {
                        symColHeader,sharesColHeader,entryColHeader,priceColHeader,priceChangeColHeader,unrealColHeader,unrealPctColHeader
                    };
                }

                return _colHeaders;
            }
        }
        public override View OnCreateView(LayoutInflater inflater, ViewGroup container, Bundle savedInstanceState)
        {



            base.OnCreateView(inflater, container, savedInstanceState);

            // The fragment survives configuration changes, and the check below hands back the same
            // view so the spinner, list and adapter are not rebuilt.
            RetainInstance = true;

            if (_view != null)
            {
                return _view;
            }

            LastScroll = System.DateTime.Now;

            View view = inflater.Inflate(Resource.Layout.BrokerageOrdersView, container, false);

            _Account = view.FindViewById<Spinner>(Resource.Id.Account);            
            _Account.ItemSelected += _Account_ItemSelected;
            // The spinner shows this list, and accountID reads the same list by spinner position,
            // so the two must stay in the same order.
            var allAccounts = ClientPacketHandler.Broker.AllAccounts();            
            accounts = allAccounts.Select(x => new NameIDPair { n = x.Name, i = x.ID.ToString() }).ToList();
            _Account.Adapter = new SimpleListAdapter(this.Activity, accounts);

            RTDate = view.FindViewById<TextView>(Resource.Id.RTDate);

            nativeList = view.FindViewById<ListView>(Resource.Id.symbolList);
            nativeList.SetSelector(Android.Resource.Drawable.ListSelectorBackground);
            nativeList.ItemClick += clicked;

            // Any scroll state change, starting or stopping, moves the stamp forward.
            nativeList.ScrollStateChanged += (o, e) => {
               
                LastScroll = DateTime.Now;
            };

            RegisterForContextMenu(nativeList);

            symCol = view.FindViewById<LinearLayout>(Resource.Id.WL_col_symbol);
            priceCol = view.FindViewById<LinearLayout>(Resource.Id.WL_col_price);
            entryCol = view.FindViewById<LinearLayout>(Resource.Id.WL_col_entry);
            unrealCol = view.FindViewById<LinearLayout>(Resource.Id.WL_col_unreal);

            symColHeader = view.FindViewById<TextView>(Resource.Id.WL_header_symbol);
            sharesColHeader = view.FindViewById<TextView>(Resource.Id.WL_header_shares);
            entryColHeader = view.FindViewById<TextView>(Resource.Id.WL_header_entry);
            priceColHeader = view.FindViewById<TextView>(Resource.Id.WL_header_price);
            priceChangeColHeader = view.FindViewById<TextView>(Resource.Id.WL_header_pct);
            unrealColHeader = view.FindViewById<TextView>(Resource.Id.WL_head_unreal);
            unrealPctColHeader = view.FindViewById<TextView>(Resource.Id.WL_header_unrealpct);

            // Each sortable column carries a name tag that sortByTag reads when the column is
            // clicked.
            symCol.SetTag(Resource.Id.TagName, "symbol");
            priceCol.SetTag(Resource.Id.TagName, "price");
            entryCol.SetTag(Resource.Id.TagName, "position");
            unrealCol.SetTag(Resource.Id.TagName, "change");

            symCol.Click += sortByTag;
            priceCol.Click += sortByTag;
            entryCol.Click += sortByTag;
            unrealCol.Click += sortByTag;
            // Called only after every header view is assigned, so the lazily built header array
            // holds real views.
            setSortColor();

            _view = view;

            // Creates the adapter with an empty list, so every later setData call only swaps its
            // data.
            ShowLoadingData();
            return view;
        }

        void ShowLoadingData()
        {
            // An empty list clears the rows while a load is running.
            setData(new List<Order>());
        }

        Spinner _Account;
        List<NameIDPair> accounts;
        
        /// <summary>
        /// Selecting an account blanks the list, then loads that account's orders; loadData catches
        /// its own errors.
        /// </summary>
        private async void _Account_ItemSelected(object sender, AdapterView.ItemSelectedEventArgs e)
        {
            ShowLoadingData();
            await loadData();
        }

        void Broker_OrdersUpdated(int accountID)
        {
            // The broker reports updates for any account; only the account selected in the spinner
            // is shown.
            if (this.accountID == accountID)
            {
                var orders = ClientPacketHandler.Broker.OrdersForAccount(accountID);
                // Posted to the UI thread, because the list adapter may only be changed there.
                Activity.RunOnUiThread(() => setData(orders));
                // Set right after posting, so loadData can hide progress before the posted setData
                // has drawn the rows.
                reset.Set();
            }
        }

        async void sortByTag(object sender, object args)
        {
            var oldSort = ((LinearLayout)sender).GetTag(Resource.Id.TagName).ToString();
            // The header arrow is redrawn from the current sort, then the orders are reloaded.
            setSortColor();
            await loadData();
        }

        void setSortColor()
        {
            TextView colHeaderToUse;
            // Maps the sort column name to its header; any name not listed, including
            // "LastActivity", falls back to the unreal header.
            switch (sort.column)
            {
                case "last":
                    colHeaderToUse = priceColHeader;
                    break;
                case "shares":
                    colHeaderToUse = sharesColHeader;
                    break;
                case "entry":
                    colHeaderToUse = entryColHeader;
                    break;
                case "pctchange":
                    colHeaderToUse = priceChangeColHeader;
                    break;
                case "unreal":
                    colHeaderToUse = unrealColHeader;
                    break;
                case "unrealpct":
                    colHeaderToUse = unrealPctColHeader;
                    break;
                case "symbol":
                    colHeaderToUse = symColHeader;
                    break;
                default:
                    colHeaderToUse = unrealColHeader;
                    break;
            }

            // Clears the arrow from every other header so only one column shows a sort direction.
            foreach (TextView header in columnHeaders)
            {
                if (header != colHeaderToUse)
                {
                    header.SetCompoundDrawablesWithIntrinsicBounds(0, 0, 0, 0);
                }
            }


            // Ascending shows the down arrow and any other direction shows the up arrow.
            var arrow = sort.dir == ISymbolList.SortEnum.Asc ? Resource.Drawable.arrow_down_float : Resource.Drawable.arrow_up_float;
            var drawable = Context.GetDrawable(arrow);


            // SetCompoundDrawables uses the drawable's own bounds, so they are fixed here at 40 by
            // 40 pixels.
            drawable.SetBounds(0, 0, 40, 40);
            colHeaderToUse.SetCompoundDrawables(null, null, drawable, null);
            
        }

        public override void OnSaveInstanceState(Bundle outState)
        {
        }
        /// <summary>
        /// Set when the selected account's orders arrive, so a load hides progress then, or after
        /// 10 s at most.
        /// </summary>
        AsyncAutoResetEvent reset = new AsyncAutoResetEvent(false);
        private async Task loadData()
        {            
            try
            {

                // Clearing first stops a Set left over from an earlier update from ending this
                // wait at once.
                reset.Reset();
                ClientPacketHandler.Broker.UpdateOrders(accountID);
                // Ends when Broker_OrdersUpdated sets the event or after 10000 ms; the result
                // isn't checked, so a timeout simply ends the wait.
                await reset.WaitAsync(10000);
            }
            catch (Exception e)
            {
                Log.Error("BrokerageOrdersFragment loadData failed", e);
            }
            finally
            {
                try
                {
                    // Runs on every path, and any error from hiding progress is swallowed, so
                    // loadData itself never throws.
                    this.RootActivity().hideProgress();
                }
                catch(Exception e)
                {

                }
            }
        }

        async void updateVisibleData()
        {
        }

        void setAsOf(JSONServiceResponse<List<SymbolDataJsonReturn>> data)
        {
            // Text is "Updated " followed directly by the feed and the as-of value, with no
            // separator.
            RTDate.Text = "Updated " + data.feed + data.asOf;
        }

        void startBGTask()
        {
            // Each start makes a new token source; the loop captures its own copy, so a later
            // start does not affect an older loop's token.
            _cancelSource = new CancellationTokenSource();
            var cancelSource = _cancelSource;
            // StartNew with an async lambda returns a task for the outer delegate, so _bgTask
            // finishes at the first await, not when the loop ends.
            _bgTask = Task.Factory.StartNew(async () =>
            {
                while (!cancelSource.IsCancellationRequested)
                {
                    // Cancellation is only checked between 5 s delays, so a loop can make one more
                    // pass after Cancel.
                    await Task.Delay(5000);
                    // Refreshes only when the list has rows and scrolling stopped over 1.5 s ago;
                    // a scroll 1 s earlier skips this pass.
                    if (System.DateTime.Now.Subtract(LastScroll).TotalSeconds > 1.5 && adapter != null && adapter.Count > 0)
                    {
                        updateVisibleData();
                    }
                }
            });

        }

        public override void OnStart()
        {


            try
            {
                
                IFragmentRoot root = this.RootActivity();

                root.setTitle(this.title, string.Empty);
                root.hideToolbar();

                // Paired with the removal in OnStop, so order updates reach the fragment only
                // while it is started.
                ClientPacketHandler.Broker.OrdersUpdated += Broker_OrdersUpdated;
                if (adapter == null)
                {
                    // Runs only when no adapter exists yet; its task is not awaited, and it
                    // catches its own errors.
                    loadData();
                }

                startBGTask();
                if (adapter != null)
                {
                    updateVisibleData();
                }
            }
            catch (Exception ex)
            {
                Log.Error("WatchListFragment OnStart Failed", ex);
            }

            base.OnStart();
        }

        public override void OnPause()
        {
            // Stops the background loop; OnStart makes a new token source and a new loop.
            _cancelSource.Cancel();
            base.OnPause();
        }
        

        public override void OnStop()
        {
            ClientPacketHandler.Broker.OrdersUpdated -= Broker_OrdersUpdated;
            this.RootActivity().ClearRightActionButtons();
            this.Unsubscribe();
            _cancelSource.Cancel();
            base.OnStop();
        }

        public override void OnDestroy()
        {
            // Dropping the cached view and adapter makes the next OnCreateView inflate a fresh
            // layout and a fresh adapter.
            adapter = null;
            _view = null;
            base.OnDestroy();
        }
        public void setData(List<Order> data)
        {
            // The first call creates the adapter and attaches it to the list; later calls replace
            // the data on that same adapter.
            if (adapter == null)
            {
                adapter = new BrokerageOrderAdapter(base.Activity, data);
                nativeList.Adapter = adapter;
            }
            else
            {
                adapter.updateData(data);
            }
        }


        async void clicked(object sender, AdapterView.ItemClickEventArgs e)
        {
        }
    }
}
