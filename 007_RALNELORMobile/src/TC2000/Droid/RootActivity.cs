/*
 * Hosts the app's main screen: a top toolbar, a left navigation drawer, a bottom toolbar and one
 * fragment container that every screen is swapped into. OnCreate builds the views, re-logs in if
 * the session has expired, opens the socket connection and shows either the stored active watch
 * list or the user's list of watch lists. OnRestart, OnStart and OnResume each run StartOrResume,
 * which loads chart templates, subscribes to pub/sub messages until OnStop unsubscribes, sets up
 * the toolbar spinners and publishes the activity as ready. Drawer clicks and pub/sub messages
 * both end in showFragment or clearBackStackAndShow, which replace the content of MainFragCont.
 * Fragments register extra menu actions through ShowRightActionButton; these are held in
 * DynamicMenuItems and added again each time the options menu is prepared.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.OS;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;
using V4 = Android.Support.V4;
using V7 = Android.Support.V7;
using Fragment = Android.App.Fragment;
using Android.Support.V4.Widget;
using RALNELOR.Mobile.Legacy;
using Android.Support.V7.Widget;
using System.Text;
using RALNELOR.Mobile.Atlas;
using RALNELOR.Mobile.Massive;
using RALNELOR.Mobile.Massive.ViewModel;
using RALNELOR.Mobile.TC2000.Droid.Utils;
using RALNELOR.Mobile.TC2000.Droid.Commands;
using Android.Support.V7.App;
using RALNELOR.Mobile.TC2000.Droid.Fragments;
using ActionBarDrawerToggle = Android.Support.V7.App.ActionBarDrawerToggle;

namespace RALNELOR.Mobile.TC2000.Droid
{
    /// <summary>
    /// Not marked as the launcher activity, so it only opens through an Intent. It also serves as
    /// the fragment root that hosted fragments work with.
    /// </summary>
    [Activity(Label = "TC2000"
, Theme = "@style/DarkTheme"
, MainLauncher = false
)]

    public class RootActivity : Android.Support.V7.App.AppCompatActivity
        
        , V7.Widget.ActionMenuView.IOnMenuItemClickListener
        ,activities.IFragmentRoot
    {
        private V4.Widget.DrawerLayout mDrawerLayout;
        private ListView mDrawerList;
        private V7.App.ActionBarDrawerToggle mDrawerToggle;
        public V7.Widget.Toolbar bottomToolbar;
        public FrameLayout Frame;
        /// <summary>
        /// True while the four pub/sub handlers are registered. StartOrResume sets it and OnStop
        /// clears it, so the repeated StartOrResume calls of one foreground cycle subscribe only
        /// once.
        /// </summary>
        private bool mSubscibed;
        /// <summary>
        /// Resolved in OnCreate and used by showMarketIndex to fetch index data.
        /// </summary>
        private ListService RemoteLists;

        /// <summary>
        /// Set from DIService.current when the object is built, and read again at the start of
        /// OnCreate.
        /// </summary>
        DIService DIService = RALNELOR.Mobile.TC2000.Droid.DIService.current;
        /// <summary>
        /// Wraps the progress bar inside the toolbar. It is created in OnCreate, so showProgress
        /// and hideProgress depend on OnCreate having run first.
        /// </summary>
        private ProgressBarRefCounter pb;
        /// <summary>
        /// In-memory log handed to the socket client.
        /// </summary>
        private readonly MemoryLog socketLog = new MemoryLog();
        /// <summary>
        /// The last ActiveSymbol message, stored by OnActiveSymbol.
        /// </summary>
        private ActiveSymbol activeSymbolCmd;
        /// <summary>
        /// Set to true by onRootReady. Nothing here sets it back to false.
        /// </summary>
        private Boolean _isRootReady = false;
        /// <summary>
        /// Records whether showToolbar or hideToolbar was called last.
        /// </summary>
        private Boolean _showToolbar = false;

        /// <summary>
        /// Stays null until ConnectSocket runs. Its non-null check stops a second client from being
        /// created.
        /// </summary>
        private AtlasSocketClient socket;
        /// <summary>
        /// The re-login task currently shared between callers. See Reauthenticate.
        /// </summary>
        private Task<bool> reauthentication;
        private DynamicMenuItems dynamicMenuItems = new DynamicMenuItems();

        public const String TAG = "RootActivity";

        public RootActivity()
        {
            mSubscibed = false;
        }

        /// <summary>
        /// Declared async void, so Android regains control at the first await (Reauthenticate).
        /// OnStart and OnResume can therefore run StartOrResume before the socket and
        /// first-fragment steps below have run.
        /// </summary>
        protected async override void OnCreate(Bundle bundle)
        {
            base.OnCreate(bundle);

            try
            {
                this.DIService = RALNELOR.Mobile.TC2000.Droid.DIService.current;
                RemoteLists = DIService.Resolve<ListService>();

                var log = DIService.Resolve<RALNELOR.Mobile.Massive.ILog>();

                var deviceInfo = new DeviceInfo();
                // Registered here because the About dialog resolves IAppInfo later.
                DIService.registerSingleton<IAppInfo>(new RALNELOR.Mobile.TC2000.Droid.Utils.AppInfo(this.BaseContext,deviceInfo));

                // Android only accepts window feature requests before SetContentView, so both
                // requests must come first.
                SupportRequestWindowFeature((int)WindowFeatures.Progress);
                
                SupportRequestWindowFeature((int)WindowFeatures.IndeterminateProgress);

                SetContentView(Resource.Layout.activity_main);

                SetSupportProgressBarIndeterminate(true);
                SetSupportProgressBarVisibility(true);

                this.mDrawerLayout = FindViewById<V4.Widget.DrawerLayout>(Resource.Id.drawer_layout);
                var toolbar = FindViewById<V7.Widget.Toolbar>(Resource.Id.toolbar);
                SetSupportActionBar(toolbar);

                this.pb = new ProgressBarRefCounter(FindViewById<ProgressBar>(Resource.Id.toolbar_progress_bar));

                bottomToolbar = this.FindViewById<V7.Widget.Toolbar>(Resource.Id.bottom_toolbar);
                // Starts invisible. showToolbar and hideToolbar switch it on and off later.
                bottomToolbar.Visibility = ViewStates.Invisible;

                this.mDrawerList = this.FindViewById<ListView>(Resource.Id.left_drawer);
                // The order of Add calls decides each row's position. clicked looks up
                // drawerItems[e.Position], and the adapter below is built from the same list, so
                // positions and types stay matched.
                drawerItems.Add(new DrawerItem(Resource.Drawable.ic_action_view_as_list, "My WatchLists", DrawerItem.DrawerType.UserWL));
                drawerItems.Add(new DrawerItem(Resource.Drawable.ic_user_porfolio, "My Positions", DrawerItem.DrawerType.Portfolio));
                drawerItems.Add(new DrawerItem(Resource.Drawable.cat_spash, "System Lists", DrawerItem.DrawerType.ComponentList));
                drawerItems.Add(new DrawerItem(Resource.Drawable.ic_indexes, "Market Indexes", DrawerItem.DrawerType.MarketIndex));
                drawerItems.Add(new DrawerItem(Resource.Drawable.ic_forex, "Forex", DrawerItem.DrawerType.Forex));
                drawerItems.Add(new DrawerItem(Resource.Drawable.ic_search, "Search", DrawerItem.DrawerType.Search));
                drawerItems.Add(new DrawerItem(Resource.Drawable.ic_pencil, "Sign Out", DrawerItem.DrawerType.SignOut));
                drawerItems.Add(new DrawerItem(Resource.Drawable.ic_about, "About", DrawerItem.DrawerType.About));
                drawerItems.Add(new DrawerItem(Resource.Drawable.plus, "Trade", DrawerItem.DrawerType.Trade));
                drawerItems.Add(new DrawerItem(Resource.Drawable.ic_action_view_as_list, "Orders", DrawerItem.DrawerType.Orders));
                drawerItems.Add(new DrawerItem(Resource.Mipmap.icon_list_filter, "EasyScans", DrawerItem.DrawerType.EasyScan));

                var adpt = new RALNELOR.Mobile.TC2000.Droid.Adapters.DrawerItemCustomAdapter(this, Resource.Layout.listview_item_row, drawerItems.ToArray());

                this.mDrawerList.Adapter = adpt;
                this.mDrawerList.ItemClick += this.clicked;

                // Connects the drawer to the toolbar's home button. The same string resource
                // serves as both the open and the close description.
                this.mDrawerToggle = new ActionBarDrawerToggle(this, mDrawerLayout, toolbar, Resource.String.app_name, Resource.String.app_name);
                this.mDrawerLayout.SetDrawerListener(mDrawerToggle);

                
                Frame = this.FindViewById<FrameLayout>(Resource.Id.MainFragCont);

                // Only writes every non-null extra key and its value to the debug log.
                if (this.Intent.Extras != null)
                {
                    foreach (var key in this.Intent.Extras.KeySet())
                    {
                        if (key != null)
                        {
                            var value = this.Intent.Extras.GetString(key);
                            Log.Debug(TAG, "Key: {0} Value: {1}", key, value);
                        }
                    }

                }


                // If re-login fails the activity starts WelcomeActivity (unless a re-login of
                // StartOrResume did already) and finishes, so it leaves the back stack.
                if (!UserAuthentication.authenticated())
                {
                    // This shares one task with the re-login started by StartOrResume, so only one
                    // request runs at a time.
                    var restore = await Reauthenticate();
                    if (!restore)
                    {
                        if (!IsFinishing) StartActivity(typeof(WelcomeActivity));
                        Finish();
                        return;
                    }

                }
                // Runs only after the user is authenticated. A second call does nothing because
                // socket is already set.
                ConnectSocket();

                SupportActionBar.SetDisplayHomeAsUpEnabled(true);
                
                SupportActionBar.SetHomeButtonEnabled(true);
                SupportActionBar.SetTitle(Resource.String.app_name);
                
                // A null bundle means a fresh start. When the activity is recreated, the fragment
                // manager restores the earlier fragments, so none is added here.
                if (bundle == null)
                {

                    try
                    {
                        
                        ShowWatchList swl = AppStorage.ActiveWL();

                        // Null-safe check: when ActiveWL returns null, null == false is false, so
                        // both a missing list and an empty one fall through to LoadUserWatchLists.
                        if (swl?.Empty() == false)
                        {
                            showWatchList(swl);
                        }
                        else
                        {
                            LoadUserWatchLists();
                        }

                    }
                    catch (Exception ex)
                    {
                        // Any failure while reading or showing the stored list falls back to the
                        // watch list picker.
                        LoadUserWatchLists();
                    }

                }
            }
            catch (Exception ex)
            {
                throw;
            }

        }

        public void showProgress()
        {
            pb.show();
        }

        public void hideProgress()
        {
            pb.hide();
        }

        /// <summary>
        /// The returned socket is kept for the activity's lifetime. Connection status changes are
        /// delivered to Socket_ConnectedStatusChanged, and the packet handler is registered before
        /// the socket starts, so it is in place before any traffic.
        /// </summary>
        void ConnectSocket()
        {
            if (socket != null)
            {
                return;
            }
            var appState = new AppState();
            socket = new AtlasSocketClient(socketLog, ClientPacketHandler.Instance, 10000, appState.SocketIP, appState.SocketPort);
            socket.OnConnectStatusChanged += Socket_ConnectedStatusChanged;
            ClientPacketHandler.Instance.Register(socket);

            socket.StartAndStayConnected();
        }

        /// <summary>
        /// The work is moved onto the UI thread because it touches the title and other UI state.
        /// Only Connected and Disconnected are handled; any other status is ignored. On
        /// Disconnected the title becomes the enum name.
        /// </summary>
        void Socket_ConnectedStatusChanged(AtlasSocket.eConnectedStatus status, AtlasSocket.eConnectedStatus oldStatus)
        {
            RunOnUiThread(() =>
            {

                switch (status)
                {
                    case AtlasSocket.eConnectedStatus.Connected:
                        socketConnected();
                        break;
                    case AtlasSocket.eConnectedStatus.Disconnected:
                        Title = status.ToString();
                        break;
                }
            });
        }

        /// <summary>
        /// Runs on each Connected status, including reconnects, so accounts are refreshed every
        /// time.
        /// </summary>
        void socketConnected()
        {
            ClientPacketHandler.Broker.UpdateAccounts();
        }

        protected override void OnSaveInstanceState(Bundle outState)
        {
            base.OnSaveInstanceState(outState);
        }


        /// <summary>
        /// Safe to call from any thread because the work is queued onto the UI thread. If the
        /// activity is finishing by the time the queued work runs, no toast is shown.
        /// </summary>
        public void showToast(Context ctx, string msg, ToastLength length)
        {
            this.RunOnUiThread(() => { if (!IsFinishing) Android.Widget.Toast.MakeText(ctx, msg, length).Show(); });
        }

        /// <summary>
        /// Shows a modal progress dialog while fetching chart templates. Network loss is reported
        /// through the callback as a toast, and any exception becomes a null result. The finally
        /// block dismisses the dialog on success, on failure and on a null return.
        /// </summary>
        protected async Task<List<NameIDPair>> LoadUserSettings(Context ctx)
        {
            var userService = RALNELOR.Mobile.TC2000.Droid.DIService.current.Resolve<UserService>();
            var progress = new ProgressDialog(ctx);
            progress.SetTitle("Loading");
            progress.SetMessage("Please wait while Loading User Items..");
            progress.Show();
            try
            {
                var response = await userService.UserChartTemplates(()=>showToast(ctx,"Network Unavailable",ToastLength.Short));
                return response.data;
            }
            catch (Exception e)
            {
                return null;
            }

            finally
            {
                progress.Dismiss();
            }


        }
        /// <summary>
        /// A null result means the fetch failed, and the user gets an alert. Otherwise the
        /// templates are stored in AppStorage for the template spinner.
        /// </summary>
        async Task loadUserSettings()
        {
            var templates = await LoadUserSettings(this);
            if (templates != null)
            {
                AppStorage.setUserTempaltes(templates);
                

                
            } else
            {
                showAlert("Unable to load user data.", "Your network may be unavailable. Check for network connectivity.");
            }
        }

        /// <summary>
        /// The flag is set before publishing, so any subscriber that reads isRootReady while
        /// handling the message sees true.
        /// </summary>
        protected void onRootReady()
        {
            _isRootReady = true;
            PubSubExtensions.Publish<RootActivity>(this);
        }
        /// <summary>
        /// Runs on every StartOrResume, so both spinners are rebuilt and re-selected from
        /// AppStorage each time the activity comes to the foreground.
        /// </summary>
        protected void setupToolbar()
        {
            // Intervals
            var intervalSpinner = FindViewById<Spinner>(Resource.Id.tf);
            var intervalAdapter = ArrayAdapter.CreateFromResource(this, Resource.Array.intervals_chart_array, Android.Resource.Layout.SimpleSpinnerItem);
            intervalAdapter.SetDropDownViewResource(Android.Resource.Layout.SimpleSpinnerDropDownItem);
            intervalSpinner.Adapter = intervalAdapter;
            intervalSpinner.SetSelection(AppStorage.ActiveChart.indexForCurrentTimeFrame());

            var templateSpinner = FindViewById<Spinner>(Resource.Id.template);
            var templateAdapter = new Adapters.ChartTemplateAdapter(this);

            templateSpinner.Adapter = templateAdapter;
            templateSpinner.SetSelection(AppStorage.indexForChartTemplate());


        }
        public bool isRootReady
        {
            get { return _isRootReady; }
        }

        /// <summary>
        /// Called from OnRestart, OnStart and OnResume, so it can run up to three times per return
        /// to the foreground. The block guarded by mSubscibed loads templates and subscribes; the
        /// toolbar setup and ready notice run on every call.
        /// </summary>
        async void StartOrResume()
        {
            if (mSubscibed == false)
            {
                if (UserAuthentication.authenticated())
                {
                    // Templates are fetched from the server only when none are cached. Otherwise
                    // the cached set is updated.
                    if(AppStorage.UserTemplate.Count == 0)
                    {
                        await this.loadUserSettings();
                    } else
                    {
                        AppStorage.UpdateUserTemplates();
                    }
                   
                }
                else
                {
                    // If re-login fails, the activity goes back to WelcomeActivity and finishes,
                    // just as OnCreate does. The IsFinishing check stops a second WelcomeActivity
                    // when OnCreate has already finished the activity.
                    var restore = await Reauthenticate();
                    if(!restore)
                    {
                        if (!IsFinishing) StartActivity(typeof(WelcomeActivity));
                        Finish();
                        return;
                    }

                }
                // Clearing first means the four handlers below are each registered exactly once,
                // even if earlier subscriptions are still present.
                PubSubExtensions.Unsubscribe(this);
                PubSubExtensions.Subscribe<ShowWatchList>(this, showWatchList);
                PubSubExtensions.Subscribe<ShowSymbol>(this, showSymbol);
                PubSubExtensions.Subscribe<SelectListItem>(this, wlItemSelected);
                PubSubExtensions.Subscribe<ActiveSymbol>(this, OnActiveSymbol);
                mSubscibed = true;

            }

            setupToolbar();

            
            onRootReady();

        }
        
        /// <summary>
        /// OnCreate, OnStart and OnResume can each find the session expired before a re-login
        /// ends, so they share the one still running instead of sending their own.
        /// </summary>
        Task<bool> Reauthenticate()
        {
            // A completed task, whether it succeeded or faulted, is replaced, so a later expiry
            // starts a fresh attempt. A task that is still running is handed back to every caller.
            if (reauthentication == null || reauthentication.IsCompleted)
            {
                reauthentication = UserAuthentication.Reauthenticate(this);
            }
            return reauthentication;
        }

        /// <summary>
        /// StartOrResume is not awaited. Its synchronous part runs before base.OnResume, and the
        /// rest continues after the awaits finish.
        /// </summary>
        protected async override void OnResume()
        {
            StartOrResume();

            base.OnResume();
        }

        protected async override void OnRestart()
        {
            StartOrResume();

            base.OnRestart();
        }

        protected async override void OnStart()
        {
            StartOrResume();

            base.OnStart();
        }

        /// <summary>
        /// Unsubscribes so no navigation message is handled while the activity is stopped. Clearing
        /// mSubscibed lets the next StartOrResume subscribe again.
        /// </summary>
        protected override void OnStop()
        {
            PubSubExtensions.Unsubscribe(this);
            mSubscibed = false;
            base.OnStop();
        }

        /// <summary>
        /// Filter mode keeps the current active list and takes the title from it. Every other mode
        /// makes swl the new active list.
        /// </summary>
        async void showWatchList(ShowWatchList swl)
        {
            if (swl.Mode != WatchListViewState.ListModeEnum.Filter)
            {
                this.SupportActionBar.Title = swl.Title;
                AppStorage.SetActiveWL(swl);
            } else
            {
                var activeWL = AppStorage.ActiveWL();
                this.SupportActionBar.Title = activeWL.Title;
            }

            switch (swl.Mode)
            {
                case WatchListViewState.ListModeEnum.Filter:
                    // A filter takes on the mode of the list it filters. For example, a filter
                    // applied to an active Scan list yields the mode string "Scan" below.
                    swl.Mode = AppStorage.ActiveWL().Mode;
                    AppStateModel.Instance.WatchListState.UpdateFilter(swl.listID, swl.Title);
                    break;
                case WatchListViewState.ListModeEnum.Portfolio:
                    // listID must be numeric text here, because int.Parse throws on anything else.
                    // Portfolio returns early and never builds ListData.
                    var portfolioFragment = new PortfolioFragment(swl.Title, int.Parse(swl.listID));
                    showFragment(portfolioFragment);
                    showProgress();
                    setTitle(swl.Title, string.Empty);
                    return;
                default:
                    AppStateModel.Instance.WatchListState.UpdateActiveList(swl.listID, swl.Title
                        , swl.Mode);
                    break;

            }

            var wl = AppStateModel.Instance.WatchListState;
            
            // Built from WatchListState after the update above, not from swl directly. For
            // example, ComponentList mode maps to "List" and PersonaListWL maps to "WatchList".
            // Results are sorted by percent, descending, starting at page 1.
            ListData data = new ListData()
            {
                ListID = wl.WatchlistID,
                Name = wl.ListName,
                // The server knows the modes List, WatchList, Scan and Index.
                mode = swl.Mode == WatchListViewState.ListModeEnum.Scan ? "Scan"
                    : swl.Mode == WatchListViewState.ListModeEnum.WatchList || swl.Mode == WatchListViewState.ListModeEnum.PersonaListWL ? "WatchList" : "List",
                sort = "percent",
                dir = "desc",
                page = 1
            };

            var fragment = new WatchListFragment(data);

            showFragment(fragment);

            showProgress();
            setTitle(data.Name, string.Empty);
            return;
            
        }
        /// <summary>
        /// Wraps the single symbol in a one-item list starting at index 0 and opens its chart,
        /// adding the chart to back history.
        /// </summary>
        void showSymbol(ShowSymbol cmd)
        {
            var lst = new ListData()
            {
                StartingIndex = 0,
                Symbols = new List<SymbolDataJsonReturn> { cmd.Sym },
                Name = cmd.Sym.nme
            };
            var chartFragment = new ImageChartFragment(lst);

            showFragment(chartFragment);
        }
        /// <summary>
        /// Shows the active symbol as the toolbar subtitle and keeps the message for the
        /// ActiveSymbol property.
        /// </summary>
        void OnActiveSymbol(ActiveSymbol cmd)
        {
            this.SupportActionBar.Subtitle = cmd.Sym;
            this.activeSymbolCmd = cmd;
        }

        private ActiveSymbol ActiveSymbol => this.activeSymbolCmd;

        /// <summary>
        /// Changes StartingIndex on the list object carried by the message itself, so the chart
        /// opens at the chosen row.
        /// </summary>
        void wlItemSelected(SelectListItem cmd)
        {
            cmd.ActiveList.StartingIndex = cmd.index;
            var chartFragment = new ImageChartFragment(cmd.ActiveList);

            showFragment(chartFragment);

        }

        /// <summary>
        /// Passed to the market index fetch as its offline callback.
        /// </summary>
        public void netWorkOffline()
        {
            Toast("Network Unavailable");
        }

        /// <summary>
        /// Clears the back stack, so the picker becomes the root screen that OnBackPressed treats
        /// as the bottom.
        /// </summary>
        async void LoadUserWatchLists()
        {
            var fragment = new SimpleListFragment(WatchListViewState.ListModeEnum.WatchList, "WatchLists", null);

            clearBackStackAndShow(fragment);

            showProgress();
            hideProgress();

        }

        /// <summary>
        /// Same pattern as LoadUserWatchLists, but for account selection in Portfolio mode.
        /// </summary>
        async void LoadUserPortfolio()
        {
            var fragment = new SeparatedListFragment(WatchListViewState.ListModeEnum.Portfolio, "Choose Account", null);

            clearBackStackAndShow(fragment);

            showProgress();
            hideProgress();
        }

        public void Toast(string msg)
        {
            showToast(this, msg, ToastLength.Short);
        }

        /// <summary>
        /// Unlike the loaders above, this keeps the back stack and adds to it.
        /// </summary>
        async void LoadSytemList(string listID, string title)
        {
            setTitle(title, string.Empty);
            var fragment = new SimpleListFragment(WatchListViewState.ListModeEnum.ComponentList, title, listID);

            showFragment(fragment);
            showProgress();

            hideProgress();
        }

        public void setTitle(string main)
        {
            SupportActionBar.Title = main;
        }
        public void setTitle(string main, string sub)
        {
            SupportActionBar.Title = main;
            SupportActionBar.Subtitle = sub;
        }


        public override bool OnPrepareOptionsMenu(IMenu menu)
        {
            // The menu is cleared and inflated again on every prepare, so the dynamic items are
            // re-added each time to match what is currently registered.
            menu.Clear();
            MenuInflater.Inflate(Resource.Menu.items, menu);
            
            this.dynamicMenuItems.AddPendingItems(menu);

            return base.OnPrepareOptionsMenu(menu);
        }
        /// <summary>
        /// The drawer toggle gets first refusal, so the home button opens the drawer. Any other
        /// item turns the window progress bar on before dynamic items or the base class handle it.
        /// </summary>
        public override bool OnOptionsItemSelected(IMenuItem item)
        {
            if (this.mDrawerToggle.OnOptionsItemSelected(item))
            {
                return true;
            }

            this.SetSupportProgressBarVisibility(true);

            if (this.dynamicMenuItems.OnSelected(item))
            {
                return true;
            }

            return base.OnOptionsItemSelected(item);
        }

        /// <summary>
        /// Runs after the activity state is restored, so the drawer indicator matches whether the
        /// drawer is open.
        /// </summary>
        protected override void OnPostCreate(Bundle savedInstanceState)
        {
            base.OnPostCreate(savedInstanceState);
            mDrawerToggle?.SyncState();
        }

        /// <summary>
        /// Positions in this list match rows in the drawer adapter.
        /// </summary>
        List<DrawerItem> drawerItems = new List<DrawerItem>();
        /// <summary>
        /// Gone also removes the toolbar's layout space, whereas the Invisible set in OnCreate
        /// keeps that space.
        /// </summary>
        public void hideToolbar()
        {
            this._showToolbar = false;
            if(bottomToolbar != null)
            {
                bottomToolbar.Visibility = ViewStates.Gone;
            }
            this.dynamicMenuItems.Hide();
            
        }
        public void showToolbar()
        {
            this._showToolbar = true;
            if (bottomToolbar != null)
            {
                bottomToolbar.Visibility = ViewStates.Visible;
            }
            this.dynamicMenuItems.Show();
        }

        /// <summary>
        /// Both clear methods empty the same collection.
        /// </summary>
        public void ClearRightActionButtons()
        {
            this.dynamicMenuItems.Clear();
        }

        public void ClearActionMenuItems()
        {
            this.dynamicMenuItems.Clear();
        }

        /// <summary>
        /// Note the argument order: clicked is passed before label. The new button shows up the
        /// next time the menu is prepared.
        /// </summary>
        public void ShowRightActionButton(string key, string label, System.Action clicked, int resource)
        {
            
            this.dynamicMenuItems.AddMenuItem(key, clicked, label, resource);
        }

        /// <summary>
        /// clearBackStackAndShow always puts the root screen on the back stack, so one entry means
        /// the user is on the root. At the root, Back opens the drawer instead of leaving the
        /// activity. Any exception is reported to App Center Crashes rather than crashing the app.
        /// </summary>
        public override void OnBackPressed()
        {
            try
            {
                FragmentManager manager = this.FragmentManager;
                if (manager.BackStackEntryCount > 1)
                {
                    manager.PopBackStackImmediate();
                }
                else
                {
                    mDrawerLayout.OpenDrawer((int)GravityFlags.Start);
                }

            } catch (Exception ex)
            {
                Microsoft.AppCenter.Crashes.Crashes.TrackError(ex);
            }
        }
        public void showFragment(Fragment f)
        {
            showFragment(f, true);
        }
        /// <summary>
        /// PopBackStack with null and Inclusive removes every entry. It is queued rather than run
        /// at once, and the fragment manager runs queued work in order, so the pop finishes before
        /// the replace below. The new fragment is then the single entry on the stack.
        /// </summary>
        public void clearBackStackAndShow(Fragment f)
        {
            this.FragmentManager.PopBackStack(null, PopBackStackFlags.Inclusive);

            var transaction = this.FragmentManager.BeginTransaction();
            transaction.Replace(Resource.Id.MainFragCont, f);
            transaction.AddToBackStack(null);
            transaction.Commit();


        }
        /// <summary>
        /// Replaces the whole container. With addToHistory false, Back skips this screen.
        /// </summary>
        public void showFragment(Fragment f, Boolean addToHistory)
        {
            var transaction = this.FragmentManager.BeginTransaction();
            var fragTransaction = transaction.Replace(Resource.Id.MainFragCont, f);

            if (addToHistory == true)
            {
                fragTransaction.AddToBackStack(null);
            }
            fragTransaction.SetTransition(FragmentTransit.FragmentOpen);

            transaction.Commit();

        }

        public void showAlert(string message)
        {
            showAlert(null, message);
        }

        /// <summary>
        /// A null title leaves the dialog without a title. Nothing is shown while the activity is
        /// finishing.
        /// </summary>
        public void showAlert(string title, string message)
        {
            var alert = new V7.App.AlertDialog.Builder(this);
            if (title != null)
            {
                alert.SetTitle(title);
            }
            alert.SetMessage(message);
            alert.SetIcon(Android.Resource.Drawable.IcDialogAlert);
            alert.SetCancelable(true);
            alert.SetPositiveButton("Ok", (a, e) => { return; });
            if (!this.IsFinishing)
            {
                alert.Create().Show();
            }

        }

        /// <summary>
        /// Closes the drawer first, then branches on the type stored at the clicked position.
        /// </summary>
        private async void clicked(object sender, AdapterView.ItemClickEventArgs e)
        {
            mDrawerLayout.CloseDrawer(mDrawerList);
            
            switch (drawerItems[e.Position].type)
            {
                case DrawerItem.DrawerType.UserWL:
                    LoadUserWatchLists();
                    break;
                case DrawerItem.DrawerType.MarketMovers:
                    break;
                case DrawerItem.DrawerType.MarketIndex:
                    await showMarketIndex();
                    break;
                case DrawerItem.DrawerType.EasyScan:
                    var userInfo = UserAuth.Current;
                    // EasyScan needs the "EasyScan" permission. Users without it get an alert and
                    // the screen does not change.
                    if (userInfo.HasPermission("EasyScan"))
                        await showEasyScans();
                    else
                    {
                        this.showAlert("Requires Gold Service", "EasyScans require Gold service or higher. Visit TC2000.com for more information");
                    }
                    break;
                case DrawerItem.DrawerType.Portfolio:
                    LoadUserPortfolio();
                    break;
                case DrawerItem.DrawerType.ComponentList:
                    LoadSytemList("2", "System Lists");
                    break;

                case DrawerItem.DrawerType.Search:
                    var searchFrag = new SymbolSearchFragment(SymbolSearchFragment.SearchTargetEnum.Chart);
                    showFragment(searchFrag);
                    break;
                case DrawerItem.DrawerType.Forex:
                    // Forex opens as a component list with a fixed list id through the same path
                    // as any watch list.
                    var wl = new ShowWatchList("889", "Forex", WatchListViewState.ListModeEnum.ComponentList);
                    showWatchList(wl);
                    break;
                case DrawerItem.DrawerType.Trade:
                    showTradeTicket();
                    break;
                case DrawerItem.DrawerType.Orders:
                    showOrders();
                    break;
                case DrawerItem.DrawerType.SignOut:
                    // ClearTop together with Finish removes this activity, so Back cannot return
                    // to it after sign-out.
                    Intent signOut = new Intent(this, typeof(WelcomeActivity));
                    signOut.AddFlags(ActivityFlags.ClearTop);
                    StartActivity(signOut);
                    Finish();
                    break;
                
                
                case DrawerItem.DrawerType.About:
                    // Reads the IAppInfo registered in OnCreate to build the version and device
                    // lines of the dialog.
                    var appState = RALNELOR.Mobile.TC2000.Droid.DIService.current.Resolve<AppState>();
                    var appInfo = RALNELOR.Mobile.TC2000.Droid.DIService.current.Resolve<IAppInfo>();

                    StringBuilder sb = new StringBuilder();
                    sb.AppendLine("App Version: " + appInfo.ClientVersion);
                    sb.AppendLine("Phone Model: " + appInfo.Device.Model);
                    sb.AppendLine("OS Version: " + appInfo.Device.Version);
                    var alert = new V7.App.AlertDialog.Builder(this);
                    alert.SetTitle("TC2000");
                    alert.SetMessage(sb.ToString());
                    alert.SetIcon(Android.Resource.Drawable.IcDialogInfo);
                    alert.SetCancelable(true);
                    alert.SetPositiveButton("Ok", (a, v) => { return; });

                    alert.Create().Show();

                    break;

            }
        }

        /// <summary>
        /// The fragment is shown right away with only the list header. It receives the symbols
        /// through setData once MarketIndexes returns. On failure a toast appears, and the finally
        /// block hides progress on every path.
        /// </summary>
        async Task showMarketIndex()
        {
            
            setTitle("Market Indexes", string.Empty);
            var data = new ListData()
            {
                ListID = "MARKETINDEX",
                Name = "Market Index",
                dir = "desc",
                sort = "percent",
                page = 1,
                mode = "Index"
            };

            var fragment = new WatchListFragment(data);

            clearBackStackAndShow(fragment);

            showProgress();

            try
            {
                

                var lists = await RemoteLists.MarketIndexes(data, netWorkOffline);
                data.Symbols = lists.data;
                fragment.setData(lists);
            } catch(Exception ex)
            {
                showToast(this, "Unable to load Market Indexes", ToastLength.Short);
            } finally
            {
                hideProgress();
            }
        }

        void showTradeTicket()
        {
            var fragment = new Fragments.TradeTicketFragment();

            showFragment(fragment);
        }

        void showOrders()
        {
            var fragment = new Fragments.BrokerageOrdersFragment();

            showFragment(fragment);
        }
       
        /// <summary>
        /// Opens the list in Filter mode as the new root screen.
        /// </summary>
        async Task showEasyScans()
        {
            setTitle("EasyScans", string.Empty);
            var fragment = new SimpleListFragment(WatchListViewState.ListModeEnum.Filter, "EasyScans", null);

            clearBackStackAndShow(fragment);
              
        }

        /// <summary>
        /// Returning false tells the toolbar menu that this listener did not handle the click.
        /// </summary>
        public bool OnMenuItemClick(IMenuItem item)
        {
            return false;
        }
    }
}
