/*
 * Searches symbols as the user types and acts on a tapped result according to searchTarget. In
 * Chart mode it publishes ShowSymbol. In WL mode it adds the symbol to AddToList through
 * ListService, then publishes ShowWatchList for that list. Each text change starts a task that
 * runs searchString and shows the result in searchAdapter on the UI thread. OnCreate creates the
 * adapter, service and cancellation source before OnCreateView attaches the adapter, and the mode
 * and target list survive recreation in the saved-state bundle.
 */
using System;
using System.Collections.Generic;

using RALNELOR.Mobile.TC2000.Droid.Adapters;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Text;
using Android.Views;
using Android.Views.InputMethods;
using Android.Widget;
using Newtonsoft.Json;
using System.Threading.Tasks;
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.TC2000.Droid.activities;
using RALNELOR.Mobile.TC2000.Droid.Utils;
using System.Threading;
using Microsoft.AppCenter.Crashes;
using RALNELOR.Mobile.TC2000.Droid.Commands;
using RALNELOR.Mobile.Massive.ViewModel;

namespace RALNELOR.Mobile.TC2000.Droid
{
	class SymbolSearchFragment : SymbolListBaseFragment, ITextWatcher
	{
		ListView nativeList;
		EditText searchText;
		SymbolSearchService svc;
		/// <summary>
		/// Holds the WebClient of the latest search; searchString swaps in a new one each time and
		/// cancels the old one.
		/// </summary>
		System.Net.WebClient wc = new System.Net.WebClient();

		ListData AddToList;
		SearchTargetEnum searchTarget = SearchTargetEnum.Chart;
		SymbolSearchAdapter searchAdapter;
		protected override BaseAdapter<SymbolDataJsonReturn> Rows => searchAdapter;
		CancellationTokenSource cts;
		CancellationToken cancelToken;


        public SymbolSearchFragment() : base()
        {

        }

        public SymbolSearchFragment(SearchTargetEnum target) : base()
		{
			searchTarget = target;
		}

		/// <summary>
		/// Opening the fragment with a target list always sets WL mode.
		/// </summary>
		public SymbolSearchFragment(ListData targetList) : base()
		{
			AddToList = targetList;
			searchTarget = SearchTargetEnum.WL;
		}

		public enum SearchTargetEnum {Chart =1, WL =2};


		public override void OnCreate(Bundle savedInstanceState)
		{
			base.OnCreate(savedInstanceState);

			searchAdapter = new SymbolSearchAdapter(Activity);
			svc = new SymbolSearchService();
			cts = new CancellationTokenSource();

			// The target mode and the list to add to are restored after recreation.
			if (null != savedInstanceState)
			{
				AddToList = JsonConvert.DeserializeObject<ListData>(savedInstanceState.GetString("AddToList"));
                var target = savedInstanceState.GetString("SearchTarget");
                            if (!string.IsNullOrEmpty(target))
                {
                    SearchTargetEnum t;
                    // The saved value comes from searchTarget.ToString(), so it is "Chart" or
                    // "WL". If parsing failed, t would be 0, which names no member of the enum.
                    Enum.TryParse(target, out t);
                    searchTarget = t;
                }
			}
		}

        public override void OnSaveInstanceState(Bundle outState)
        {
            outState.PutString("SearchTarget", searchTarget.ToString());
            // A null AddToList is saved as "null", and OnCreate reads that back as null.
            outState.PutString("AddToList", JsonConvert.SerializeObject(AddToList));
            base.OnSaveInstanceState(outState);

        }
        public override View OnCreateView(LayoutInflater inflater, ViewGroup container, Bundle savedInstanceState)
		{
			base.OnCreateView(inflater, container, savedInstanceState);
			var view = inflater.Inflate(Resource.Layout.SearchFragment, container, false);

			nativeList = view.FindViewById<ListView>(Resource.Id.SearchList);
			nativeList.Adapter = searchAdapter;
			nativeList.ItemClick += Clicked;
			RegisterForContextMenu(nativeList);

			searchText = view.FindViewById<EditText>(Resource.Id.SearchFragmentText);
			searchText.AddTextChangedListener(this);

			// On any focus change, whether gained or lost, a pool thread waits 100 ms and then
			// asks on the UI thread for the soft keyboard. Activity? skips this once the fragment
			// has detached.
			searchText.FocusChange += (object sender, View.FocusChangeEventArgs evt) => {
				ThreadPool.QueueUserWorkItem(new WaitCallback(s =>
				{
					Thread.Sleep(100);
					this.Activity?.RunOnUiThread(() =>
				 {
					 var imm = (InputMethodManager)Activity.GetSystemService(Context.InputMethodService);
					 imm.ShowSoftInput(searchText, ShowFlags.Implicit);
				 });
				}));
			};

			searchText.RequestFocus();
			return view;
		}

		public override void OnStart()
		{
			this.RootActivity().hideToolbar();
			// The title shows the mode: adding to a list or opening a chart.
			if (searchTarget == SearchTargetEnum.WL)
			{
				this.RootActivity().setTitle("Add Symbol to List");
			}
			else
			{
				this.RootActivity().setTitle("Find Symbol or Company");
			}
			base.OnStart();
		}

		/// <summary>
		/// Hides the keyboard through whichever view has focus; when no view has focus, nothing is
		/// done.
		/// </summary>
		void hideKeyboard()
		{
			// Check if no view has focus:
			View view = Activity.CurrentFocus;
			if (view != null)
			{
				InputMethodManager imm = (InputMethodManager)Activity.GetSystemService(Context.InputMethodService);
				imm.HideSoftInputFromWindow(view.WindowToken, 0);
			}
		}

		/// <summary>
		/// A null result from a superseded search is ignored, and a result with an error leaves the
		/// current rows in place.
		/// </summary>
		void showSearchResults(JSONServiceResponse<List<SymbolDataJsonReturn>> results)
		{
			if(null == results)
			{
				return;
			}

			if (string.IsNullOrEmpty(results.err))
			{
				searchAdapter.updateData(results.data);
			}
		}

		string makeURL()
		{
			return svc.GetSearchURL(searchText.Text);
		}

		/// <summary>
		/// Focus and the keyboard are cleared before acting on the tapped row.
		/// </summary>
		async void Clicked(object sender, AdapterView.ItemClickEventArgs e)
		{
			try
			{
				searchText.ClearFocus();
				hideKeyboard();
				var sym = searchAdapter[e.Position];

				switch (searchTarget)
				{
					case SearchTargetEnum.Chart:
						var showSymbol = new ShowSymbol(sym);
                        this.Publish(showSymbol);
						break;
					case SearchTargetEnum.WL:
						// The confirmation toast is shown before the add request is awaited.
						this.RootActivity().Toast("Added " + sym.Sym + " to " + AddToList.Name);
						var listSvc = DIService.current.Resolve<ListService>();
						await listSvc.AddSymbolToWL(AddToList.ListID, sym.i.ToString(), this.RootActivity().netWorkOffline);

						var showWl = new ShowWatchList(AddToList.ListID, AddToList.Name, WatchListViewState.ListModeEnum.PersonaListWL);
						this.Publish(showWl);
						break;
				}
			}
			catch (Exception ex)
			{
				Crashes.TrackError(ex);
			}
		}

        /// <summary>
        /// Each search downloads on a WebClient of its own and cancels the download of the search
        /// before it; a search that a newer one has replaced returns null. Any failure becomes an
        /// empty result carrying the error text.
        /// </summary>
        async Task<JSONServiceResponse<List<SymbolDataJsonReturn>>> searchString()
        {
            var client = new System.Net.WebClient();
            // The new client is stored and the previous one is returned in one atomic step, and
            // that previous client's download is cancelled.
            Interlocked.Exchange(ref wc, client).CancelAsync();
            try
            {
                var uri = new Uri(makeURL());
                var data = JsonConvert.DeserializeObject<JSONServiceResponse<List<SymbolDataJsonReturn>>>(await client.DownloadStringTaskAsync(uri));
                // After the download, the field is checked again; if a newer search has stored its
                // client meanwhile, this result is discarded as null.
                return wc == client ? data : null;
            }
            catch (Exception ex)
            {
                var d = new JSONServiceResponse<List<SymbolDataJsonReturn>>();
                d.data = new List<SymbolDataJsonReturn>();
                d.err = ex.Message;
                return d;
            }
        }

		async void showChartForSymbol()
		{
		}

        /// <summary>
        /// Every edit starts a background search; the result is shown through showSearchResults on
        /// the UI thread, so stale results are filtered there.
        /// </summary>
        public void AfterTextChanged(IEditable s)
        {
            Task.Factory.StartNew(async () =>
            {
                if(!cts.IsCancellationRequested)
                {
                    var results = await searchString();
                    Activity?.RunOnUiThread(() =>
                    {
                        showSearchResults(results);
                    });
                }
            });
        }

        /// <summary>
        /// Required by ITextWatcher; searching reacts only in AfterTextChanged.
        /// </summary>
        public void BeforeTextChanged(Java.Lang.ICharSequence s, int start, int count, int after)
		{
		}

		public void OnTextChanged(Java.Lang.ICharSequence s, int start, int before, int count)
		{
		}
	}
}
