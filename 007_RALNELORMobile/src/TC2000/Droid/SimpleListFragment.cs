/*
 * Shows one set of named lists, chosen by mode, and opens the one the user taps. Title, mode and
 * listID come from the constructor or, after re-creation, from the saved bundle read in OnCreate.
 * The instance is retained, and it keeps its view, so the list is loaded only while adapter is
 * null. loadData picks the ListService call by mode and builds a SimpleListAdapter. clicked
 * unwraps the tapped NameIDPair and publishes ShowWatchList, with Scans turned into Filter.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Android.OS;
using Android.Views;
using Android.Widget;
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.Massive.ViewModel;
using RALNELOR.Mobile.TC2000.Droid.activities;
using RALNELOR.Mobile.TC2000.Droid.Adapters;
using RALNELOR.Mobile.TC2000.Droid.Commands;
using RALNELOR.Mobile.TC2000.Droid.Utils;
using Microsoft.AppCenter.Crashes;

namespace RALNELOR.Mobile.TC2000.Droid
{
    /// <summary>
    /// A plain list of named lists from ListService, chosen by mode: the user's watchlists, the
    /// system lists under listID, or the easy scans; tapping one publishes ShowWatchList.
    /// </summary>
    class SimpleListFragment : BaseFragment
    {
        ListView nativeList;

        View view;

        SimpleListAdapter adapter;
        WatchListViewState.ListModeEnum _mode;
        string title;
        string listID;

        ListService RemoteLists;

        /// <summary>
        /// The platform recreates fragments through a parameterless constructor. In that case the
        /// fields are filled from the saved bundle in OnCreate.
        /// </summary>
        public SimpleListFragment()
        {
        }

        public SimpleListFragment(WatchListViewState.ListModeEnum mode, string title, string listID)
        {
            _mode = mode;
            this.listID = listID;
            this.title = title;
        }

        public override void OnSaveInstanceState(Bundle outState)
        {
            // These keys must match the ones OnCreate reads. The mode is stored as its int value.
            outState.PutString("title", title);
            outState.PutInt("mode", (int)_mode);
            outState.PutString("listID", listID);
            base.OnSaveInstanceState(outState);
        }

        public override void OnCreate(Bundle savedInstanceState)
        {
            // Resolved before anything else because loadData, run from OnStart, needs it.
            RemoteLists = DIService.Resolve<ListService>();

            // The bundle is null on first creation, and then the constructor's values stand.
            if (savedInstanceState != null)
            {
                _mode = (WatchListViewState.ListModeEnum)savedInstanceState.GetInt("mode");
                title = savedInstanceState.GetString("title");
                listID = savedInstanceState.GetString("listID");
            }

            base.OnCreate(savedInstanceState);
        }

        public override View OnCreateView(LayoutInflater inflater, ViewGroup container, Bundle savedInstanceState)
        {
            base.OnCreateView(inflater, container, savedInstanceState);

            // A retained instance keeps its fields across configuration changes, which lets the
            // cached view and adapter below be reused.
            RetainInstance = true;

            if (view != null)
            {
                // Returning the cached view skips the ItemClick subscription, so clicked stays
                // attached only once.
                return view;
            }

            View newView = inflater.Inflate(Resource.Layout.ListsView, container, false);

            nativeList = newView.FindViewById<ListView>(Resource.Id.mainList);
            nativeList.SetSelector(Android.Resource.Drawable.ListSelectorBackground);
            nativeList.ItemClick += clicked;

            view = newView;
            return newView;
        }

        public override void OnStart()
        {
            IFragmentRoot root = this.RootActivity();

            root.setTitle(this.title, string.Empty);
            root.hideToolbar();

            // adapter is null on the first start and after OnDestroy, so lists load once per
            // lifetime of the instance. The task is not awaited, because loadData handles its own
            // errors.
            if (adapter == null)
            {
                loadData();
            }

            base.OnStart();
        }

        public override void OnDestroy()
        {
            // Clearing both forces a new view and a fresh load if the instance is used again.
            view = null;
            adapter = null;
            base.OnDestroy();
        }

        /// <summary>
        /// A scan, from the drawer or from a list's scan picker, filters the active list, so both
        /// publish Filter; any other list opens in this fragment's mode.
        /// </summary>
        private void clicked(object sender, AdapterView.ItemClickEventArgs e)
        {
            // The adapter hands back an ObjectWrapper, and Cast unwraps it to the NameIDPair.
            // Clicks need the adapter, which is set in the same step that attaches it to the list.
            NameIDPair item = ObjectTypeHelper.Cast<NameIDPair>(adapter.GetItem(e.Position));

            // A scan tap publishes Filter. Every other mode is passed through, so a watchlist tap
            // publishes WatchList.
            var mode = (_mode == WatchListViewState.ListModeEnum.Scans) ? WatchListViewState.ListModeEnum.Filter : _mode;
            ShowWatchList cmd = new ShowWatchList(item.i, item.n, mode);

            this.Publish(cmd);
        }

        private async Task loadData()
        {
            try
            {
                // Shown inside the try, so the finally hides it even when the call throws.
                this.RootActivity().showProgress();
                List<NameIDPair> lists;
                switch (_mode)
                {
                    case WatchListViewState.ListModeEnum.WatchList:
                        lists = await RemoteLists.UserWatchListsAsync(this.RootActivity().netWorkOffline);
                        break;
                    case WatchListViewState.ListModeEnum.ComponentList:
                        lists = await RemoteLists.SystemListsAsync(listID, this.RootActivity().netWorkOffline);
                        break;
                    // Handles Scans and any other mode not listed above by loading the easy scans.
                    default:
                        lists = await RemoteLists.EasyScansAsync(this.RootActivity().netWorkOffline);
                        break;
                }

                // The list is shown only after the load completes, and adapter stays null if it
                // fails.
                adapter = new SimpleListAdapter(base.Activity, lists);
                nativeList.Adapter = adapter;
            }
            catch (Exception e)
            {
                Crashes.TrackError(e);
                // Failures while showing the toast are tracked too, so no exception leaves the
                // catch.
                try
                {
                    this.RootActivity().Toast("Error Loading Lists");
                }
                catch (Exception e2)
                {
                    Crashes.TrackError(e2);
                }
            }
            finally
            {
                // Runs after success and failure alike, so the progress indicator never stays up.
                this.RootActivity().hideProgress();
            }
        }
    }
}
