/*
 * Shows one symbol list in an Android fragment: a list, watchlist, scan or market index set,
 * picked by the list's mode, with sortable columns, an optional scan filter, page loading on
 * scroll and a timed refresh of the visible rows. ActiveList holds the page, sort and mode.
 * loadData fetches a fresh first page and passes it to setData, while loadNewPage appends later
 * pages as scrolling nears the end. Filter state lives in the shared WatchListState, whose change
 * event redraws the filter header while the fragment is started. OnStart subscribes, loads data
 * when no adapter exists and starts a background refresh loop that OnPause and OnStop cancel.
 */
using System;
using System.Threading;
using System.Threading.Tasks;

using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;

using RALNELOR.Mobile.TC2000.Droid.Utils;
using RALNELOR.Mobile.TC2000.Droid.Adapters;
using RALNELOR.Mobile.Massive.ViewModel;
using RALNELOR.Mobile.TC2000.Droid.Commands;

using RALNELOR.Mobile.Legacy;
using System.Collections.Generic;
using Microsoft.AppCenter.Crashes;
using Android.Gestures;
using Microsoft.AppCenter.Analytics;
using RALNELOR.Mobile.TC2000.Droid.activities;
using Application = Android.App.Application;

namespace RALNELOR.Mobile.TC2000.Droid
{

	class WatchListFragment : SymbolListBaseFragment
	{

		ListView nativeList;

		TextView symCol;
		TextView priceCol;
		TextView changeCol;

		ListService RemoteLists;
		Task _bgTask;

		TextView filterSelect;
		View filterHeader;
		CancellationTokenSource _cancelSource;
		Toast toast;

		/// <summary>
		/// Set when a next-page request starts and cleared in loadNewPage once the request returns,
		/// so scroll events during a fetch don't ask for the same page again.
		/// </summary>
		bool mLoadingMore;
		private View _view;
		/// <summary>
		/// Reset on every scroll-state change; the background loop refreshes only after 1.5 seconds
		/// have passed since then, so rows aren't rewritten mid-scroll.
		/// </summary>
		DateTime LastScroll;
		private TextView RTDate;
		private TextView ScanDate;
		private ImageButton RefreshButton;		
		/// <summary>
		/// Read from the singleton on each access, so every instance of this fragment shares one
		/// filter id, name and active flag.
		/// </summary>
		private WatchListViewState state => AppStateModel.Instance.WatchListState;
		/// <summary>
		/// Null while the filter is off, so requests go unfiltered even when a FilterId is still
		/// remembered.
		/// </summary>
		private string Filter
		{
			get { return state.isFilterActive ? state.FilterId: null; }
		}

		public WatchListFragment() 
		{
		}

		public WatchListFragment(ListData ld) : base()
		{
			ActiveList = ld;
		}

		public WatchListFragment(ListData ld, string filterId, string FilterName) : base()
		{
			ActiveList = ld;
			// Writes into the shared state, so the filter changes for anything else that reads
			// WatchListState.
			state.FilterId = filterId;
			state.FilterName = FilterName;
		}

		public override void OnCreate(Bundle savedInstanceState)
		{			
			// On recreation, the list with its page, sort and mode comes back from the JSON
			// written in OnSaveInstanceState; a failed parse is only reported and leaves
			// ActiveList unchanged.
			if (savedInstanceState != null)
			{
				try
				{
					ActiveList = Newtonsoft.Json.JsonConvert.DeserializeObject<ListData>(savedInstanceState.GetString("listData"));
				}
				catch (Exception e)
				{
					Crashes.TrackError(e);
				}
			}
			base.OnCreate(savedInstanceState);
		}

		private void SetViewFromState()
		{

			try
			{
				filterHeader.Visibility = state.isFilterActive ? ViewStates.Visible : ViewStates.Gone;
				if (state.isFilterActive)
				{
					// The trailing character is drawn in the icon font set on filterSelect in
					// OnCreateView.
					filterSelect.Text = $"Scan {state.FilterName} \uF0D7";
				}
			}
			catch(Exception e)
			{
				Crashes.TrackError(e);
			}
			
		}

		public override View OnCreateView(LayoutInflater inflater, ViewGroup container, Bundle savedInstanceState)
		{
			base.OnCreateView(inflater,container,savedInstanceState);
			// Together with the cached _view, a repeat call returns the same view with its
			// handlers already attached, so they are never wired twice.
			RetainInstance = true;
			if (_view != null)
                return _view;

			LastScroll = DateTime.Now;
			View view = inflater.Inflate(Resource.Layout.WatchList, container, false);

			filterHeader = view.FindViewById<LinearLayout>(Resource.Id.filterHeader);
			filterSelect = view.FindViewById<TextView>(Resource.Id.filterSelect);
			filterSelect.Typeface = FontManager.FontAwesomeRegular(Context);
			filterSelect.Text = "Scan:  \uF0D7";
			filterSelect.Click += FilterSelect_Click;

			ScanDate = view.FindViewById<TextView>(Resource.Id.filterDate);
			ScanDate.TextAlignment = TextAlignment.ViewEnd;
			
			RefreshButton = view.FindViewById<ImageButton>(Resource.Id.refreshButton);
			RefreshButton.Click += RefreshButton_Click;

			RTDate = view.FindViewById<TextView>(Resource.Id.rtDate);
			nativeList = view.FindViewById<ListView>(Resource.Id.wsList);
			nativeList.SetSelector(Android.Resource.Drawable.ListSelectorBackground);
			nativeList.ItemClick += clicked;
			this.RegisterForContextMenu(nativeList);
			nativeList.ScrollStateChanged +=  async (o, e) =>
			{
				int lastInScreen = nativeList.LastVisiblePosition;
				// For example, with 50 rows loaded the threshold is 35, so a page is requested
				// once row 35 or later is on screen, as long as pgN is still below pgs.
				int loadThreshold = nativeList.Count - 15;
				LastScroll = DateTime.Now;
				// When scrolled  to threshold, request more data and display toast if not already loading and not all data loaded
				if (lastInScreen >= loadThreshold && !mLoadingMore && adapter.Data.pgN < adapter.Data.pgs)
				{				
					Activity.RunOnUiThread(() =>
					{
						if (!Activity.IsFinishing)
						{
							toast = Toast.MakeText(this.View.Context, "Loading....", ToastLength.Short);
							toast.Show();
						}
					});
					mLoadingMore = true;
					// ld is the same object as ActiveList, so the increment persists and the next
					// request asks for the page after this one.
					var ld = ActiveList;
					ld.page++;
					await loadNewPage(ld, Filter);
				}
			};

			symCol = view.FindViewById<TextView>(Resource.Id.colSymbol);
			priceCol = view.FindViewById<TextView>(Resource.Id.colPrice);
			changeCol = view.FindViewById<TextView>(Resource.Id.colChange);


			symCol.SetTag(Resource.Id.tag, "sym");
			priceCol.SetTag(Resource.Id.tag, "price");
			changeCol.SetTag(Resource.Id.tag, "percent");

			symCol.Click += sortByTag;
			priceCol.Click += sortByTag;
			changeCol.Click += sortByTag;

			// The first arrow always goes on the change column, with its direction taken from the
			// list's current sort and dir.
			setSortColor(changeCol, ActiveList);

			RemoteLists = RALNELOR.Mobile.TC2000.Droid.DIService.current.Resolve<RALNELOR.Mobile.Legacy.ListService>();

			_view = view;
			SetViewFromState();
			return view;
		}

		private void FilterSelect_Click(object sender, EventArgs e)
		{
			ShowSelectScan();
		}

		private async void RefreshButton_Click(object sender, EventArgs e)
		{
			ScanDate.Text = "Scanning...";
			// A refresh restarts paging from the first page.
			ActiveList.page = 1;
			await loadData(ActiveList);
		}


		private async void sortByTag (object sender, object args)
		{			
			var tv = (TextView)sender;
			// The tags set in OnCreateView ("sym", "price", "percent") are the values passed to
			// SetSortBy and the values setSortColor switches on.
			var tag = tv.GetTag(Resource.Id.tag).ToString();

			var ld = ActiveList;
			ld.SetSortBy(tag);
			ld.page = 1;

			await loadData(ld);

			// The arrow moves only after the reload finishes.
			setSortColor(tv, ld);
		}

		private void setSortColor(TextView sorted, ListData ld)
		{
			//clear all
			if (sorted != symCol)
				symCol.SetCompoundDrawablesWithIntrinsicBounds(0, 0, 0, 0);

			if (sorted != priceCol)
				priceCol.SetCompoundDrawablesWithIntrinsicBounds(0, 0, 0, 0);

			if (sorted != changeCol)
				changeCol.SetCompoundDrawablesWithIntrinsicBounds(0, 0, 0, 0);
			
			// sort up
			int res = Resource.Mipmap.btn_list_column_arrow_sort_ascend;

			// For "sym" the mapping is inverted: dir "asc" shows the descend arrow. For "price"
			// and "percent", "desc" shows it. Any other sort value keeps the ascend icon.
			switch (ld.sort)
			{
				case "price":
					if (ld.dir == "desc")
						res = Resource.Mipmap.btn_list_column_arrow_sort_descend;
					break;

				case "sym":
					if (ld.dir == "asc")
						res = Resource.Mipmap.btn_list_column_arrow_sort_descend;
					break;

				case "percent":
					if (ld.dir == "desc")
						res = Resource.Mipmap.btn_list_column_arrow_sort_descend;
					break;

				/// default Sorted always Asc
			}

			sorted.SetCompoundDrawablesWithIntrinsicBounds(0, 0, res, 0);
		}




		/// <summary>
		/// Fetches the page already set in ld.page and appends it to the adapter instead of
		/// replacing the rows. mLoadingMore is cleared after the request returns, whatever the
		/// result. ld.Symbols then holds only this page's rows.
		/// </summary>
		async System.Threading.Tasks.Task loadNewPage(ListData ld, string filter)
		{
			RALNELOR.Mobile.Legacy.JSONServiceResponse<List<RALNELOR.Mobile.Legacy.SymbolDataJsonReturn>> response = null;

			// Must pick the same service as loadData for each mode, or later pages would come from
			// a different source than page one; so the mode is compared case-insensitively, too.
			switch (ActiveList.mode.ToUpper())
			{
				case "LIST":
					response = await RemoteLists.ListDataAsync(ld, this.RootActivity().netWorkOffline, filter);
					break;
				case "WATCHLIST":
					response = await RemoteLists.ListDataAsync(ld, this.RootActivity().netWorkOffline, filter);
					break;
				case "SCAN":
					response = await RemoteLists.EasyScanDataAsync(ld, this.RootActivity().netWorkOffline);
					break;
				default:
					response = await RemoteLists.MarketIndexes(ld, this.RootActivity().netWorkOffline);
					break;
			}
			mLoadingMore = false;
			toast.Cancel();
			if (response != null)
			{
				ld.Symbols = response.data;
				adapter.appendPage(response);
			}
			// setAsOf ignores a null response, so the previous timestamp stays on screen.
			setAsOf(response);
		}


		public override void OnSaveInstanceState(Bundle outState)
		{			
			// The whole ActiveList is stored under "listData", the key OnCreate reads back.
			var listJson = Newtonsoft.Json.JsonConvert.SerializeObject(ActiveList);
			outState.PutString("listData", listJson);
			base.OnSaveInstanceState(outState);
		}

		/// <summary>
		/// Replaces the adapter's content with a fresh response and scrolls to the top. A null
		/// response shows a "No data" toast, and also "None" as the scan date when the filter is
		/// on. An exception becomes an "Unable to load" toast. Any failure while hiding the
		/// progress indicator is swallowed, so it can't escape the finally block.
		/// </summary>
		async System.Threading.Tasks.Task loadData(ListData ld)
		{
			try
			{
				RALNELOR.Mobile.Legacy.JSONServiceResponse<List<RALNELOR.Mobile.Legacy.SymbolDataJsonReturn>> response = null;

				// Compared case-insensitively, as in loadNewPage.
				var listMode = ActiveList.mode.ToUpper();

				if (listMode == "LIST" || listMode == "WATCHLIST")
				{
					// Only the list modes pass Filter; scan and index requests take none.
					response = await RemoteLists.ListDataAsync(ld, this.RootActivity().netWorkOffline, Filter);
				}
				else if (listMode == "SCAN")
				{
					response = await RemoteLists.EasyScanDataAsync(ld, this.RootActivity().netWorkOffline);
				}
				else
				{
					response = await RemoteLists.MarketIndexes(ld, this.RootActivity().netWorkOffline);
				}


				if (response != null)
				{
					ld.Symbols = response.data;
					setData(response);
					nativeList.SetSelection(0);
				}
				else
				{
					if (state.isFilterActive)
					{
						ScanDate.Text = "None";
					}
					this.RootActivity().Toast("No data for " + ActiveList.Name);
				}
				
			}
			catch (Exception)
			{
				this.RootActivity().Toast("Unable to load " + ActiveList.Name);
			}
			finally
			{
				try { this.RootActivity().hideProgress(); } catch (Exception) { }
			}

		}

		/// <summary>
		/// Collects the i value of each visible row, requests fresh data for those symbols and
		/// writes it back over the same row range. For example, with rows 10 to 20 visible it sends
		/// 11 ids and calls updateData(response, 10, 20). Nothing runs unless more than one row is
		/// visible.
		/// </summary>
		private async void updateVisibleData()
		{
			try
			{
				RALNELOR.Mobile.Legacy.JSONServiceResponse<List<RALNELOR.Mobile.Legacy.SymbolDataJsonReturn>> response = null;

				List<int> syms = new List<int>();

				int start = nativeList.FirstVisiblePosition;
				int end = nativeList.LastVisiblePosition;

				if (end > start)
				{
					// make a list to request
					for (int i = start; i <= end; i++)
					{
						syms.Add(adapter.Data.data[i].i);
					}

					response = await RemoteLists.SymbolDataAsync(syms, this.RootActivity().netWorkOffline);

					if (response != null)
						adapter.updateData(response, start, end);

					setAsOf(response);
				}
			}
			catch ( Exception ex)
			{
				Log.Error("updateVisible failed", ex);
			}
		}

		private void setAsOf(RALNELOR.Mobile.Legacy.JSONServiceResponse<List<SymbolDataJsonReturn>> data)
		{
			if (data == null)
				return;
			// feed and asOf are joined with no separator between them.
			RTDate.Text = "Updated " + data.feed + data.asOf;
		}

		private void setScanDateAsOf(RALNELOR.Mobile.Legacy.JSONServiceResponse<List<SymbolDataJsonReturn>> data)
		{
			if (state.isFilterActive)
			{
				try
				{
					// Keeps the text up to the second colon: "10:30:15" becomes "10:30 ". A value
					// with fewer parts throws, and the catch leaves the text unchanged.
					var parts = data.asOf.Split(':');
					ScanDate.Text = $"{parts[0]}:{parts[1]} ";
				}
				catch (Exception ){}
			}
		}

		void startBGTask()
		{
			_cancelSource = new CancellationTokenSource();
			// A local, so this loop stops on its own source even after a later start replaces it.
			var cancelSource = _cancelSource;
			// StartNew with an async lambda returns a Task<Task>, so _bgTask completes at the
			// lambda's first await, not when the loop ends.
			_bgTask = Task.Factory.StartNew(async () =>
			{
				while (!cancelSource.IsCancellationRequested)
				{
					// The delay takes no token, so after a cancel the loop still finishes its
					// current wait and one more check before it exits.
					await Task.Delay(5000);

					if (DateTime.Now.Subtract(LastScroll).TotalSeconds > 1.5 && Activity != null)
					{
						Activity.RunOnUiThread(() =>
						{
							if (adapter != null && adapter.Count > 0)
							{
									updateVisibleData();
							}
						});
					}
				}

			});
		}

		public override void OnStart()
		{
			try
			{
				// Added here and removed in OnStop, so the handler is attached once per start.
				state.OnStateChange += SetViewFromState;

				var root = this.RootActivity();
				root.setTitle(ActiveList.Name, string.Empty);
				root.hideToolbar();
				
				// if we don't have data, LOAD it!
				if (adapter == null)
				{
					// Not awaited, so OnStart goes on while the first page loads.
					loadData(ActiveList);
				}

				if (ActiveList.isPersonalList() && ActiveList.mode.ToUpper() == "WATCHLIST")
				{
					root.ShowRightActionButton("addSymbol", "Add to Watchlist", onAddSymbolClicked, Resource.Mipmap.icon_list_add2);
				}

				root.ShowRightActionButton("filter", "Scan", onFilterClicked, Resource.Mipmap.icon_list_filter);
					
				startBGTask();


				// When the adapter already exists, the visible rows refresh right away instead of
				// waiting for the loop's first 5-second tick.
				if (adapter != null)
				{
					updateVisibleData();
				}
			}
			catch (Exception e)
			{
				Log.Error("WatchListFragment OnStart Failed", e);
			}
			base.OnStart();
		}

		private void ShowSelectScan()
		{
			var selectScan = new SimpleListFragment(WatchListViewState.ListModeEnum.Scans, "Select Condition to Scan", null);
			this.RootActivity().showFragment(selectScan);
		}

		private async void onFilterClicked()
		{
			state.ToggleFilter();
			// After the toggle, an empty FilterId opens the scan picker instead of reloading.
			if (string.IsNullOrEmpty(state.FilterId))
			{
				ShowSelectScan();
			}
			else
			{
				// The filtered or unfiltered rows load from the first page.
				ActiveList.page = 1;
				await loadData(ActiveList);
			}
		}

		public void onAddSymbolClicked()
		{
			// show add symbol
			this.RootActivity().showFragment(new SymbolSearchFragment(ActiveList));
		}

		public override void OnResume()
		{
			// Paused without being stopped, OnStart doesn't run again: the loop starts here.
			if (_cancelSource?.IsCancellationRequested == true)
				startBGTask();
			base.OnResume();
		}

		public override void OnPause()
		{
			// Stops the refresh loop when the screen loses focus; OnStart, or OnResume after a
			// pause alone, makes a new source when it comes back.
			_cancelSource.Cancel();
			base.OnPause();
		}

		public override void OnStop()
		{
			this.RootActivity().ClearRightActionButtons();
			PubSubExtensions.Unsubscribe(this);
			state.OnStateChange -= SetViewFromState;
			_cancelSource.Cancel();
			base.OnStop();
		}

		public override void OnDestroy()
		{
			// Dropping the adapter and the cached view makes a recreated fragment inflate its
			// layout again and load fresh data in OnStart.
			adapter = null;
			_view = null;
			base.OnDestroy();
		}

		/// <summary>
		/// The first response creates the adapter and binds it to the list; later responses go to
		/// updateData. Both timestamps are refreshed either way.
		/// </summary>
		public void setData(RALNELOR.Mobile.Legacy.JSONServiceResponse<List<RALNELOR.Mobile.Legacy.SymbolDataJsonReturn>> data)
		{
			if (adapter == null)
			{
				adapter = new WatchListViewAdapter(Activity, data);
				nativeList.Adapter = adapter;
			}
			else {
				adapter.updateData(data);
			}
			setAsOf(data);
			setScanDateAsOf(data);
		}

		async void clicked(object sender, AdapterView.ItemClickEventArgs e)
		{			
			// Resets Symbols to all loaded rows, because loadNewPage leaves it holding only the
			// last page; e.Position then indexes into that full list.
			ActiveList.Symbols = adapter.Data.data;

			var cmd = new SelectListItem(ActiveList) { index = e.Position };
			this.Publish(cmd);
		}
	}
}
