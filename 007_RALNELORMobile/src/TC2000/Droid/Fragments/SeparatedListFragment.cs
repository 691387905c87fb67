/*
 * Shows a sectioned list of lists for one mode. In Portfolio mode it fetches the user's brokerage
 * accounts, splits them into live and paper sections, and publishes a ShowWatchList when a row is
 * tapped. Mode, title and listID go into the saved bundle and are read back in OnCreate. OnStart
 * creates the adapter and starts the load, both once; other modes leave the list without an
 * adapter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Android.App;
using Android.Graphics;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.Massive;
using RALNELOR.Mobile.Massive.ViewModel;
using RALNELOR.Mobile.TC2000.Droid.activities;
using RALNELOR.Mobile.TC2000.Droid.Adapters;
using RALNELOR.Mobile.TC2000.Droid.Commands;
using RALNELOR.Mobile.TC2000.Droid.Utils;
using Microsoft.AppCenter.Crashes;

using Newtonsoft.Json;

using Path = System.IO.Path;

namespace RALNELOR.Mobile.TC2000.Droid.Fragments
{

    class SeparatedListFragment : BaseFragment
    {
        IList<string> items;

        ListView nativeList;

        View view;

        SeparatedListAdapter adapter;
        WatchListViewState.ListModeEnum _mode;
        string title;
        string listID;

        ListService RemoteLists;

        public SeparatedListFragment()
        {
        }

        public SeparatedListFragment(WatchListViewState.ListModeEnum mode, string title, string listID)
        {
            _mode = mode;
            this.listID = listID;
            this.title = title;
        }

        public override void OnSaveInstanceState(Bundle outState)
        {
            // These keys must match the ones OnCreate reads back.
            outState.PutString("title", title);
            outState.PutInt("mode", (int)_mode);
            outState.PutString("listID", listID);
            base.OnSaveInstanceState(outState);
        }

        public void SimpleAdapter(IList<string> items)
        {
            this.items = items;
        }
        public override void OnCreate(Bundle savedInstanceState)
        {
            RemoteLists = DIService.Resolve<ListService>();


            if (savedInstanceState != null)
            {
                // The mode is saved as an int and cast back to the enum.
                _mode = (WatchListViewState.ListModeEnum)savedInstanceState.GetInt("mode");
                title = savedInstanceState.GetString("title");
                listID = savedInstanceState.GetString("listID");
            }

            base.OnCreate(savedInstanceState);
        }
        public override View OnCreateView(LayoutInflater inflater, ViewGroup container, Bundle savedInstanceState)
        {



            base.OnCreateView(inflater, container, savedInstanceState);

            RetainInstance = true;

            // With RetainInstance, a second OnCreateView returns the view built the first time.
            if (view != null)
            {
                return view;
            }



            View newView = inflater.Inflate(Resource.Layout.ListsView, container, false);


            nativeList = newView.FindViewById<ListView>(Resource.Id.mainList);
            nativeList.SetSelector(Android.Resource.Drawable.ListSelectorBackground);
            nativeList.ItemClick += clicked;

            view = newView;
            return newView;
        }
        
        public void setData(string header, List<NameIDPair> data)
        {            
            // Each call appends one header plus its rows; the adapter must already exist, which
            // OnStart ensures.
            adapter.AddSection(header, new SimpleListAdapter(base.Activity, data));
        }

        public override void OnStart()
        {

            IFragmentRoot root = this.RootActivity();

            root.setTitle(this.title, string.Empty);
            root.hideToolbar();

            // Creating the adapter and loading only once keeps a restarted fragment from adding
            // the same sections again.
            if (adapter == null)
            {
                adapter = new SeparatedListAdapter(this.Activity);
                // Not awaited; loadData catches and reports its own errors.
                loadData();
            }
            
            base.OnStart();
        }

        public override void OnDestroy()
        {
            view = null;
            adapter = null;
            base.OnDestroy();
        }

        

        private async void clicked(object sender, AdapterView.ItemClickEventArgs e)
        {
            // The tapped row is cast to a name and ID pair: i is the list ID, n its name.
            NameIDPair item = ObjectTypeHelper.Cast<NameIDPair>(adapter.GetItem(e.Position));

            // The command always asks for Portfolio mode, whatever mode this fragment was opened
            // in.
            ShowWatchList cmd = new ShowWatchList(item.i, item.n, WatchListViewState.ListModeEnum.Portfolio);

            this.Publish(cmd);
        }

        private async Task loadData()
        {
            // Kept, so progress is hidden even when the fragment is detached before the load ends.
            IFragmentRoot root = this.RootActivity();
            try
            {
                root.showProgress();
                switch (_mode)
                {
                    case WatchListViewState.ListModeEnum.Portfolio:
                        var userService = DIService.Resolve<UserService>();
                        var accounts = await userService.BrokerageAccounts();
                        // Accounts are split by isSimulated; live accounts form the first section
                        // and paper accounts the second, and an empty group gets no section.
                        var paperAccounts = accounts.Where(x => x.isSimulated).Select(x => new NameIDPair { n = x.Name, i = x.ID.ToString() }).ToList();
                        var liveAccounts = accounts.Where(x => !x.isSimulated).Select(x => new NameIDPair { n = x.Name, i = x.ID.ToString() }).ToList();
                        if(liveAccounts.Count > 0)                        
                            setData("TC2000 Brokerage",liveAccounts);
                        if(paperAccounts.Count > 0)
                            setData("Paper Accounts",paperAccounts);
                        // The adapter is attached only after its sections are added; other modes
                        // never attach it.
                        nativeList.Adapter = adapter;
 
                        break;
                    default:
                        break;
                }
             
            }
            catch (Exception e)
            {
                // On failure the user sees a toast; an error while showing it is sent to crash
                // tracking instead of being thrown.
                try
                {
                    this.RootActivity().hideProgress();
                    this.RootActivity().Toast("Error Loading Lists");
                }
                catch(Exception e2)
                {
                    Crashes.TrackError(e2);
                }
            }
            finally
            {
                // Hides progress on every path, using the root captured before the first await.
                root.hideProgress();
            }
        }
    }
}
