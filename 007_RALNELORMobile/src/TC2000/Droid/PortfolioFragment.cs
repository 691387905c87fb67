/*
 * Shows one brokerage portfolio's positions in a sortable list, with account totals in a footer.
 * OnCreateView inflates the layout once and caches it in _view, and tapping a column header
 * changes the sort and reloads. OnStart does a full sorted load through loadData when there is no
 * adapter yet. A loop started by startBGTask then refreshes only the visible rows every 5 seconds,
 * but only after the list has been still for 1.5 seconds. OnPause and OnStop cancel that loop, and
 * the portfolio ID is kept across recreation in the saved-state bundle.
 */
using System;
using System.Collections.Generic;
using Android.Support.V4.Widget;
using Android.Widget;
using Android.OS;
using Android.Views;
using Android.Content;
using RALNELOR.Mobile.TC2000.Droid.Adapters;
using System.Threading.Tasks;
using RALNELOR.Mobile.TC2000.Droid.activities;
using System.Threading;
using RALNELOR.Mobile.Massive.ViewModel;
using Newtonsoft.Json;
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.Massive;
using Android.OS.Mtp;
using System.Linq;
using Android.Graphics.Drawables;
using RALNELOR.Mobile.TC2000.Droid.Utils;
using RALNELOR.Mobile.Interfaces;
using Android.Graphics;
using RALNELOR.Mobile.TC2000.Droid.Commands;

namespace RALNELOR.Mobile.TC2000.Droid
{
    class PortfolioFragment : BaseFragment
    {
        ListView nativeList;
        LinearLayout symCol;
        LinearLayout entryCol;
        LinearLayout priceCol;
        LinearLayout unrealCol;
        LinearLayout dayPLCol;

        TextView symColHeader;
        TextView sharesColHeader;
        TextView entryColHeader;
        TextView priceColHeader;
        TextView pctColHeader;
        TextView todayPnL;
        TextView unrealColHeader;
        TextView unrealPctColHeader;
        TextView AccountPNLToday;
        TextView AccountUnreal;
        TextView AccountValue;


        ListService RemoteLists;
        Task  _bgTask;
        CancellationTokenSource _cancelSource;
        Toast toast;
        bool mLoadingMore = false;
        View _view;
        /// <summary>
        /// Set on every scroll-state change; the refresh loop waits until more than 1.5 seconds
        /// have passed since this time.
        /// </summary>
        DateTime LastScroll;
        TextView RTDate;

        int portfolioID;
        PortfolioAdapter adapter;
        String title;
        /// <summary>
        /// The first load sorts by the "unreal" column, descending.
        /// </summary>
        PortfolioColumnSort sort = new PortfolioColumnSort("unreal", ISymbolList.SortEnum.Desc);

        public PortfolioFragment()
        {

        }
        /// <summary>
        /// The listID parameter becomes the portfolio ID used in every service call; OnStart shows
        /// the title.
        /// </summary>
        public PortfolioFragment(string title, int listID)
        {
            this.portfolioID = listID;
            this.title = title;
        }




        public override void OnCreate(Bundle savedInstanceState)
        {
            if (null != savedInstanceState)
            {
                // Reads back the JSON int that OnSaveInstanceState stores under "listData"; for
                // example, the string "42" gives portfolio 42.
                portfolioID = JsonConvert.DeserializeObject<int>(savedInstanceState.GetString("listData"));

            }
            base.OnCreate(savedInstanceState);
        }

        public override View OnCreateView(LayoutInflater inflater, ViewGroup container, Bundle savedInstanceState)
        {
            base.OnCreateView(inflater, container, savedInstanceState);
            // With RetainInstance set, the fragment instance survives configuration changes. The
            // cached _view is then returned as it is, so handlers are not attached twice.
            RetainInstance = true;
            if (null != _view)
            {
                return _view;
            }

            LastScroll = DateTime.Now;

            var view = inflater.Inflate(Resource.Layout.PortfolioFragment, container, false);
            RTDate = view.FindViewById<TextView>(Resource.Id.RTDate);

            nativeList = view.FindViewById<ListView>(Resource.Id.PortfolioList);
            nativeList.SetSelector(Android.Resource.Drawable.ListSelectorBackground);
            nativeList.ItemClick += clicked;

            // Every scroll-state change pushes back the next background refresh.
            nativeList.ScrollStateChanged += (o, e) =>
            {
                LastScroll = DateTime.Now;
            };

            RegisterForContextMenu(nativeList);

            symCol = view.FindViewById<LinearLayout>(Resource.Id.symCol);
            priceCol = view.FindViewById<LinearLayout>(Resource.Id.priceCol);
            entryCol = view.FindViewById<LinearLayout>(Resource.Id.entryCol);
            unrealCol = view.FindViewById<LinearLayout>(Resource.Id.unrealCol);
            dayPLCol = view.FindViewById<LinearLayout>(Resource.Id.dayPLCol);

            symColHeader = view.FindViewById<TextView>(Resource.Id.symColHeader);
            sharesColHeader = view.FindViewById<TextView>(Resource.Id.sharesColHeader);
            entryColHeader = view.FindViewById<TextView>(Resource.Id.entryColHeader);
            priceColHeader = view.FindViewById<TextView>(Resource.Id.priceColHeader);
            pctColHeader = view.FindViewById<TextView>(Resource.Id.pctColHeader);
            todayPnL = view.FindViewById<TextView>(Resource.Id.todayPnL);
            unrealColHeader = view.FindViewById<TextView>(Resource.Id.unrealColHeader);
            unrealPctColHeader = view.FindViewById<TextView>(Resource.Id.unrealPctColHeader);

            AccountPNLToday = view.FindViewById<TextView>(Resource.Id.AccountPNLToday);
            AccountUnreal = view.FindViewById<TextView>(Resource.Id.AccountUnreal);
            AccountValue = view.FindViewById<TextView>(Resource.Id.AccountValue);


            // Each tag string is the key that sortByTag passes to sort.nextSortCol, which chooses
            // the next column and direction.
            symCol.SetTag(Resource.Id.tag, "symbol");
          
            priceCol.SetTag(Resource.Id.tag, "price");
            entryCol.SetTag(Resource.Id.tag, "position");
            unrealCol.SetTag(Resource.Id.tag, "change");
            dayPLCol.SetTag(Resource.Id.tag, "daypl");

            symCol.Click += sortByTag;
           
            priceCol.Click += sortByTag;
            entryCol.Click += sortByTag;
            unrealCol.Click += sortByTag;
            dayPLCol.Click += sortByTag;

            RemoteLists = DIService.current.Resolve<ListService>();
            setSortColor();

            _view = view;
            return view;
        }

        /// <summary>
        /// Advances the sort from the tapped column's tag, moves the arrow to the new header, then
        /// reloads every position from the server in the new order.
        /// </summary>
        async void sortByTag(object sender, object args)
        {
            var tag = ((LinearLayout)sender).GetTag(Resource.Id.tag).ToString();
            sort = sort.nextSortCol(tag);

            setSortColor();
            await loadData();
        }

        TextView[] _colHeaders;
        /// <summary>
        /// Built on first use and then cached, so it must not be read before OnCreateView has found
        /// the headers, or it keeps null entries.
        /// </summary>
        TextView[] columnHeaders
        {
            get
            {
                if(_colHeaders == null)
                {
                    _colHeaders = new TextView[]
                    {
                        symColHeader, pctColHeader, sharesColHeader, entryColHeader,
                        priceColHeader, todayPnL,  unrealColHeader, unrealPctColHeader,
                    };
                }
                return _colHeaders;
            }
        }
        /// <summary>
        /// Maps sort.column to its header; "value" and "entry" share the entry header, and any
        /// unknown column falls back to the unreal header. It clears the arrow from every other
        /// header and gives the chosen one arrowline5 when descending, arrowline3 otherwise.
        /// </summary>
        void setSortColor()
        {
            TextView view;
            switch (sort.column)
            {
                case "last":
                    view = priceColHeader;
                    break;
                case "shares":
                    view = sharesColHeader;
                    break;
                case "entry":
                    view = entryColHeader;
                    break;
                case "value":
                    view = entryColHeader;
                    break;
                case "pctchange":
                    view = pctColHeader;
                    break;
                case "unreal":
                    view = unrealColHeader;
                    break;
                case "unrealpct":
                    view = unrealPctColHeader;
                    break;
                case "symbol":
                    view = symColHeader;
                    break;
                case "daypl":
                    view = todayPnL;
                    break;
                default:
                    view = unrealColHeader;
                    break;
            }
            foreach (var item in columnHeaders)
            {
                if(item != view)
                {
                    item.SetCompoundDrawablesWithIntrinsicBounds(0, 0, 0, 0);
                }
            }
            var res = (sort.dir == ISymbolList.SortEnum.Desc) ? Resource.Drawable.arrowline5 : Resource.Drawable.arrowline3;
            var drawable = Context.GetDrawable(res);
            // SetCompoundDrawables draws using the drawable's own bounds, so the bounds must be
            // set first; here they are 40 by 40 pixels.
            drawable.SetBounds(0, 0, 40, 40);
            view.SetCompoundDrawables(null, null, drawable, null);
        }

        public override void OnSaveInstanceState(Bundle outState)
        {
            string jsonData = JsonConvert.SerializeObject(portfolioID);
            outState.PutString("listData", jsonData);
            base.OnSaveInstanceState(outState);
        }
     
        /// <summary>
        /// Fetches every position sorted by the current column; the ascending flag is true only
        /// when the direction is Asc. If the response or its Positions is null, the footer and list
        /// stay as they were. The progress indicator is hidden in every case.
        /// </summary>
        async Task loadData()
        {
            try
            {
                PositionPNL portfolioData = null;
                portfolioData = await RemoteLists.PortfolioPnl(portfolioID, sort.column, sort.dir == ISymbolList.SortEnum.Asc);


                if (null == portfolioData || null == portfolioData.Positions)
                  return;

               updateFooter(portfolioData);

               setData(portfolioData.Positions.ToList());
                // Moves the list back to the top so a new sort starts at the first row.
                nativeList.SetSelection(0);  //reset list view on reload
            }
            catch (Exception ex)
            {
                Log.Error("loadData failed", ex);
            }
            finally
            {
                // An error while hiding the progress indicator is ignored so that it cannot escape
                // from the finally block.
                try
                {
                    this.RootActivity().hideProgress();}
                catch (Exception ex) { }
            }
        }

        /// <summary>
        /// Collects the BFCID of each visible row from FirstVisiblePosition to LastVisiblePosition
        /// inclusive; for example, rows 3 to 7 give five IDs. It requests PnL for just those
        /// positions and writes the result into that adapter range. When end is below start, no
        /// request is made.
        /// </summary>
        async void updateVisibleData()
        {
            try
            {
                List<int> symList = new List<int>();
                var start = nativeList.FirstVisiblePosition;
                var end = nativeList.LastVisiblePosition;

                if (end >= start)
                {
                    for (var i = start; i <= end; i++)
                    {
                        symList.Add(adapter[i].BFCID);
                    }

                    var data = await RemoteLists.PortfolioPnl(portfolioID, symList);

                    // The fragment can detach during the await, so results are applied on the UI
                    // thread only when an Activity is still present.
                    if (data != null && this.Activity != null)
                    {
                        this.Activity.RunOnUiThread(() =>
                        {
                            updateFooter(data);
                            adapter.updateData(data.Positions, start, end);
                        });
                    }
                }

            }
            catch (Exception ex)
            {
                Log.Error("updateVisible failed", ex);
            }
        }

        void updateFooter(PositionPNL data)
        {
            RTDate.Text = data.dt;
            setFooterLabel(AccountPNLToday, data.AccountPNL, "N0");
            setFooterLabel(AccountUnreal, data.AccountUnreal, "N0");
            setFooterLabel(AccountValue, data.AccountValue, "N0");
        }

        /// <summary>
        /// Zero and gains are shown in green, losses in red. The "N0" format gives whole numbers
        /// with group separators under the current culture; in en-US, 1234.4 shows as "1,234".
        /// </summary>
        void setFooterLabel(TextView label, decimal val, string format)
        {
            Color color = (val >= 0) ? DefaultColors.NetGreenTint.ToAndroidColor() : DefaultColors.NetRed.ToAndroidColor();
            label.SetTextColor(color);
            label.Text = val.ToString(format);
        }


        /// <summary>
        /// Each call creates a new cancellation source, and the loop keeps its own copy of it.
        /// Cancelling the source that is in the field at that moment stops that loop, even after a
        /// later call replaces the field. The wait comes before the check, so the first refresh
        /// comes at least 5 seconds after the start.
        /// </summary>
        void startBGTask()
        {
            _cancelSource = new CancellationTokenSource();
            var cancelSource = _cancelSource;
            _bgTask = Task.Factory.StartNew(async () =>
            {
                while (!cancelSource.IsCancellationRequested)
                {
                    await Task.Delay(5000);
                    // The loop checks cancellation only before each wait, so one refresh can still
                    // be queued after Cancel. A refresh also needs an adapter with at least one
                    // row.
                    if (DateTime.Now.Subtract(LastScroll).TotalSeconds > 1.5 && null != adapter  && adapter.Count >0)
                    {
                            // On the UI thread, so the rows are not read while a sort replaces them.
                            Activity?.RunOnUiThread(updateVisibleData);
                    }
                }
            });
        }

        /// <summary>
        /// Sets the title and hides the toolbar. The first start begins a full load without
        /// awaiting it, because loadData catches its own errors. Later starts refresh the visible
        /// rows at once. The refresh loop is started on every call.
        /// </summary>
        public override void OnStart()
        {
            try
            {
                var root = this.RootActivity();
                root.setTitle(title, string.Empty);
                root.hideToolbar();

                if (null == adapter)
                {
                    loadData();
                }
                startBGTask();

                if (null != adapter)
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
        /// <summary>
        /// Stops the refresh loop while the fragment is not in the foreground; OnStart, or OnResume
        /// after a pause alone, starts a new one.
        /// </summary>
        public override void OnPause()
        {
            _cancelSource.Cancel();
            base.OnPause();
        }
        /// <summary>
        /// OnStart has just made a fresh source, so no second loop starts then. A new loop starts
        /// here only when OnPause cancelled the current one.
        /// </summary>
        public override void OnResume()
        {
            if (_cancelSource.IsCancellationRequested)
            {
                startBGTask();
            }
            base.OnResume();
        }
        /// <summary>
        /// Removes the action buttons and this fragment's subscriptions, and stops the refresh
        /// loop.
        /// </summary>
        public override void OnStop()
        {
           
            this.RootActivity().ClearRightActionButtons();
            this.Unsubscribe();
            _cancelSource.Cancel();
            base.OnStop();
        }
        /// <summary>
        /// Dropping the adapter and the cached view makes the next OnCreateView rebuild the layout
        /// and the next OnStart do a full load.
        /// </summary>
        public override void OnDestroy()
        {
            adapter = null;
            _view = null;
            base.OnDestroy();
        }


        /// <summary>
        /// The first call creates the adapter and attaches it to the list; later calls replace the
        /// adapter's data.
        /// </summary>
        public void setData(List<Position> data)
        {
            if (null == adapter)
            {
                this.adapter = new PortfolioAdapter(Activity, data);
                nativeList.Adapter = this.adapter;
            }
            else
            {
                adapter.updateData(data);
            }
        }

        /// <summary>
        /// Copies every position into a ListData for this portfolio: average cost becomes Entry,
        /// total quantity becomes Shares, and the portfolio ID becomes AccountID. It publishes the
        /// list as a SelectListItem that carries the tapped row's index.
        /// </summary>
        async void clicked(object sender, AdapterView.ItemClickEventArgs e)
        {
            ListData listItem = new ListData();
            listItem.BrokerageAccountID = portfolioID;

            List<SymbolDataJsonReturn> symbols = new List<SymbolDataJsonReturn>();
            foreach (var pos in adapter.Items)
            {
                symbols.Add(new SymbolDataJsonReturn() { i = pos.BFCID, Entry = pos.AverageCost, Shares = pos.TotalQuantity, Sym = pos.Symbol, AccountID = this.portfolioID});
            }
            listItem.Symbols = symbols;
            listItem.Name = title;

            var selectListItem = new SelectListItem(listItem) { index = e.Position };
            this.Publish(selectListItem);
        }

     }
}
