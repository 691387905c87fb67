/*
 * Shows a swipeable pager of chart images with one page per symbol in a ListData, plus a price
 * quote for each page. ImageChartFragment builds the pager and adapter and publishes the selected
 * page's symbol as an ActiveSymbol message. While it is started, it also wires the root activity's
 * bottom toolbar (zoom, timeframe and template) to the shared AppStorage.ActiveChart. Each
 * ImageChart page marks its ChartImageLoader dirty on ActiveChart property changes, matching
 * ActiveSymbol messages and view size changes, and fetches a quote on each start. Handlers added
 * in OnCreate and OnStart are removed in OnStop so a page can start again without double
 * subscriptions. The list and the symbol survive recreation as JSON in the saved-state bundle.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text;
using System.Threading.Tasks;
using Android.Content;
using Android.Gestures;
using Android.Graphics;
using Android.Support.V4.Widget;
using Android.Support.V4.App;
using Android.Views.Animations;
using Newtonsoft.Json;
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.Massive;
using RALNELOR.Mobile.TC2000.Droid.Commands;
using RALNELOR.Mobile.TC2000.Droid.Utils;
using RALNELOR.Mobile.TC2000.Store;
using Android.Widget;
using Android.Views;
using Android.OS;
using RALNELOR.Mobile.TC2000.Droid.activities;
using Microsoft.AppCenter.Analytics;
using Microsoft.AppCenter.Crashes;
using Android.Support.V4.View;
using Fragment = Android.App.Fragment;
using FragmentPagerAdapter = Android.Support.V13.App.FragmentPagerAdapter;

namespace RALNELOR.Mobile.TC2000.Droid
{
    class ImageChartFragment : BaseFragment
	{
		/// <summary>
		/// ZoomChartIn and ZoomChartOut keep ActiveChart.Zoom within 1 to 5.
		/// </summary>
		private const int MIN_ZOOM = 1;
		private const int MAX_ZOOM = 5;
		private ViewPager vp;
		private Toast toast = null;
		private ImageChartFragmentAdapter adapter;
		private ListData ActiveList;

		
		private bool needRegisterActiveChart = true;
		private bool chartDirty = true;
		/// <summary>
		/// onStartOrResume runs on both OnStart and OnResume; this flag lets the toolbar handlers
		/// be added once, and teardownChartToolbar sets it back.
		/// </summary>
		private bool needSetupToolbar = true;
		/// <summary>
		/// The parameterless constructor gives an empty list so the fragment can be built with no
		/// arguments; OnCreate then replaces it from saved state when present.
		/// </summary>
		public ImageChartFragment()
		{
			ActiveList = new ListData
			{
				StartingIndex = 0,
				Symbols = new List<SymbolDataJsonReturn>(),
				Name = "",
			};
		}

		public ImageChartFragment(ListData list)
		{
			this.ActiveList = list;
		}

		/// <summary>
		/// Pages are created through ChildFragmentManager, so they belong to this fragment.
		/// SetCurrentItem with false jumps straight to the starting page, and the starting symbol
		/// is published directly so pages know which one is active before any swipe.
		/// </summary>
		public override View OnCreateView(LayoutInflater inflater, ViewGroup container, Bundle savedInstanceState)
		{
			base.OnCreateView(inflater, container, savedInstanceState);
			chartDirty = true;
			View view = inflater.Inflate(Resource.Layout.vp_picturechartview, container, false);
			vp = view.FindViewById<ViewPager>(Resource.Id.picturechartviewpager);
			adapter = new ImageChartFragmentAdapter(this.ChildFragmentManager, this.ActiveList.StartingIndex, this.ActiveList);
			vp.Adapter = adapter;
			vp.SetCurrentItem(ActiveList.StartingIndex, false);
			vp.OffscreenPageLimit = 0;
			vp.PageSelected += onPageSelected;
			vp.PageScrolled += onPageScrolled;
			publishSelectedSymbol(ActiveList.StartingIndex);
			return view;
		}

		/// <summary>
		/// Position seen by the previous scroll event; -1 means none yet.
		/// </summary>
		int prevScrollPage = -1;

		/// <summary>
		/// Example: on the last of 5 pages, the first settled event stores 4. Dragging further then
		/// reports position 4 with offset 0 again and shows "End Of List".
		/// </summary>
		void onPageScrolled(object sender, ViewPager.PageScrolledEventArgs e)
		{
			if ((e.Position == (adapter.Count - 1)) && e.PositionOffset == 0 && prevScrollPage == e.Position)
			//第二个等于是限制必须是需要page scroll to 末端。offset=0限制只有page scroll 完成才触发，不会在过程中触发。
			{
				showToast("End Of List");
			}
			else if ((e.Position == 0) && e.PositionOffset == 0 && prevScrollPage == e.Position)
			{
				showToast("Start of List");
			}

			prevScrollPage = e.Position;
		}

		/// <summary>
		/// The adapter's active page feeds onAddSymbolClicked and the isActive flag of pages
		/// created later.
		/// </summary>
		protected void onPageSelected(object sender, ViewPager.PageSelectedEventArgs e)
		{
			adapter.setActivePage(e.Position);
			publishSelectedSymbol(e.Position);
		}

		/// <summary>
		/// An out-of-range index, including any index on an empty list, publishes nothing;
		/// exceptions are reported to App Center rather than thrown.
		/// </summary>
		protected void publishSelectedSymbol(int idx)
		{
			try
			{
				if (idx >= 0 && idx < ActiveList.Symbols.Count)
				{
					SymbolDataJsonReturn sym = ActiveList.Symbols[idx];
					this.Publish(new ActiveSymbol(sym.i, sym.Sym));
				}
			}
			catch (Exception ex)
			{
				Crashes.TrackError(ex);
			}
		}



		protected override void Dispose(bool disposing)
		{
			base.Dispose(disposing);

		}

		public override void OnAttach(Android.App.Activity activity)
		{
			base.OnAttach(activity);

		}


		/// <summary>
		/// If the root activity is not ready, one RootActivity message triggers OnRootReady, and
		/// the subscription is then removed so the setup runs once per wait.
		/// </summary>
		private void onStartOrResume()
		{
			

			var root = this.RootActivity();
			if (root is object)
			{
				if (root.isRootReady)
				{
					OnRootReady(root);
				}
				else
				{
					this.Subscribe<RootActivity>((dat) =>
					{
						OnRootReady(root);
						this.Unsubscribe<RootActivity>();
					});

				}
			}

		}

		public void onAddSymbolClicked()
		{
			var root = this.RootActivity();
			// An empty list has no symbol to add.
			if (adapter.activePage >= this.ActiveList.Symbols.Count)
				return;

			var dialog = new AddSymbolToWatchlistDialog(this.ActiveList.Symbols[adapter.activePage], root);
			dialog.show();
		}
		/// <summary>
		/// Sets the title from the list name, wires the toolbar (once, through needSetupToolbar),
		/// shows the toolbar and adds the Add to Watchlist button.
		/// </summary>
		private void OnRootReady(IFragmentRoot root)
		{

			root.setTitle(this.ActiveList.Name);
			setupChartToolbar();
			root.showToolbar();
			root.ShowRightActionButton("addSymbol", "Add to Watchlist", onAddSymbolClicked, Resource.Drawable.plus);

		}

		public override void OnStart()
		{
			onStartOrResume();
			base.OnStart();
		}

		public override void OnResume()
		{
			onStartOrResume();

			base.OnResume();
		}

		public override void OnPause()
		{
			base.OnPause();
		}

		/// <summary>
		/// Exceptions from teardown are swallowed so base.OnStop always runs.
		/// </summary>
		public override void OnStop()
		{

			try
			{
				teardownChartToolbar();

			}
			catch (Exception ex)
			{
			}
			base.OnStop();


		}

		/// <summary>
		/// Recycles every bitmap in the shared BitmapCache, not only this pager's, then unhooks the
		/// pager events.
		/// </summary>
		public override void OnDestroy()
		{
			try
			{
				BitmapCache.Current.Recylcle();
				vp.PageSelected -= onPageSelected;
				vp.PageScrolled -= onPageScrolled;
			}
			catch (Exception ex)
			{
			}
			base.OnDestroy();
		}

		RootActivity MyActivity
		{
			get { return (RootActivity)Activity; }
		}

		/// <summary>
		/// The list is restored before base.OnCreate; if the key is missing or the JSON fails, the
		/// list from the constructor stays.
		/// </summary>
		public override void OnCreate(Bundle savedInstanceState)
		{
			if (savedInstanceState is object)
			{
				try
				{
					string listData = savedInstanceState.GetString("listData");
					if (listData != null)
					{
						this.ActiveList = JsonConvert.DeserializeObject<ListData>(listData);
					}
				}
				catch (Exception ex)
				{
					Crashes.TrackError(ex);
				}
			}
			base.OnCreate(savedInstanceState);
		}

		public override void OnSaveInstanceState(Bundle outState)
		{
			var savestring = JsonConvert.SerializeObject(ActiveList);
			// The "listData" key must match the one read in OnCreate.
			outState.PutString("listData", savestring);
			base.OnSaveInstanceState(outState);
		}

		RootActivity Root
		{
			get { return (RootActivity)Activity; }
		}

		private void setupChartToolbar()
		{
			if (needSetupToolbar)
			{
				var toolbar = Root.bottomToolbar;
				var chartIn = toolbar.FindViewById<ImageButton>(Resource.Id.chartIn);
				var chartOut = toolbar.FindViewById<ImageButton>(Resource.Id.chartOut);
				var template = toolbar.FindViewById<Spinner>(Resource.Id.template);
				var tf = toolbar.FindViewById<Spinner>(Resource.Id.tf);
				chartIn.Click += ZoomChartIn;
				chartOut.Click += ZoomChartOut;
				tf.ItemSelected += tf_selected;
				template.ItemSelected += chartTemplate_selected;
				needSetupToolbar = false;

			}
		}


		private void tf_selected(object sender, AdapterView.ItemSelectedEventArgs e)
		{

			var spinner = (Spinner)sender;
			var val = spinner.GetItemAtPosition(e.Position);
			showToast(val.ToString());
			var root = this.RootActivity();

			// The spinner position is passed directly as the timeframe index, so the spinner's
			// item order must match ActiveChart's timeframe order.
			AppStorage.ActiveChart.SetTimeFrameForIndex(e.Position);

		}

		/// <summary>
		/// Cancelling the previous toast makes rapid messages replace each other instead of
		/// queueing. The toast is posted to the UI thread and skipped once the activity is
		/// finishing.
		/// </summary>
		private void showToast(string msg)
		{
			if (toast != null)
			{
				toast.Cancel();
			}
			if (View != null && View.Context != null)
			{
				this.Activity.RunOnUiThread(() =>
				{

					if (!this.Activity.IsFinishing)
					{
						toast = Toast.MakeText(View.Context, msg, ToastLength.Short);
						toast.Show();
					}
				});
			}
		}

		private void chartTemplate_selected(object sender, AdapterView.ItemSelectedEventArgs e)
		{

			var spinner = (Spinner)sender;
			// Each item must be a NameIDPair whose i field holds an integer; Int32.Parse throws
			// otherwise.
			var val = spinner.GetItemAtPosition(e.Position).Cast<NameIDPair>();
			showToast(val.n);
			AppStorage.ActiveChart.TemplateID = Int32.Parse(val.i);
		}

		/// <summary>
		/// Example: at Zoom 5, only "Max Zoom" is shown and the zoom stays 5.
		/// </summary>
		private void ZoomChartIn(object sender, EventArgs e)
		{
			if (AppStorage.ActiveChart.Zoom < MAX_ZOOM)
			{
				AppStorage.ActiveChart.Zoom += 1;
				showToast("Zoom In");
			}
			else
			{
				showToast("Max Zoom");
			}

		}

		private void ZoomChartOut(object sender, EventArgs e)
		{
			if (AppStorage.ActiveChart.Zoom > MIN_ZOOM)
			{
				AppStorage.ActiveChart.Zoom -= 1;
				showToast("Zoom Out");

			}
			else
			{
				showToast("Min Zoom");
			}
		}

		/// <summary>
		/// Mirrors setupChartToolbar and resets its flag. Failures, for instance a null Activity,
		/// are swallowed.
		/// </summary>
		private void teardownChartToolbar()
		{
			try
			{
				var toolbar = Root.bottomToolbar;
				var chartIn = toolbar.FindViewById<ImageButton>(Resource.Id.chartIn);
				var chartOut = toolbar.FindViewById<ImageButton>(Resource.Id.chartOut);
				var template = toolbar.FindViewById<Spinner>(Resource.Id.template);
				var tf = toolbar.FindViewById<Spinner>(Resource.Id.tf);
				chartIn.Click -= ZoomChartIn;
				chartOut.Click -= ZoomChartOut;
				tf.ItemSelected -= tf_selected;
				template.ItemSelected -= chartTemplate_selected;
				needSetupToolbar = true;
			}
			catch (Exception ex)
			{
			}


		}
	}

	/// <summary>
	/// Count is fixed at construction from the list size, so the adapter must be rebuilt if the
	/// list changes.
	/// </summary>
	class ImageChartFragmentAdapter : FragmentPagerAdapter
	{
		int _activePage;
		string _listWhenCreated;
		public ImageChartFragmentAdapter(Android.App.FragmentManager fm, int activePage, ListData list) : base(fm)
		{
			ActiveList = list;
			Count = list.Symbols.Count;
			log.Info("Fragment Adapter Created " + _listWhenCreated);
			_activePage = activePage;
		}

		readonly ListData ActiveList;
		AppState appState = DIService.current.Resolve<AppState>();
		ILog log = DIService.current.Resolve<ILog>();
		/// <summary>
		/// A new ImageChart is built per position and marked active only when the position equals
		/// the current active page.
		/// </summary>
		public override Fragment GetItem(int position)
		{
			log.Info("Get Chart Fragment for " + _listWhenCreated + " inded " + position);
			return new ImageChart(ActiveList.Symbols[position], position == this._activePage);
		}

		public void setActivePage(int idx)
		{
			_activePage = idx;

		}
		public int activePage { get { return _activePage; } }

		public override int Count { get; }


	}

	class ImageChart : BaseFragment, ViewTreeObserver.IOnGlobalLayoutListener
	{

		public ImageChart() : base()
		{
			loader = new ChartImageLoader(this, appState);

		}
		public ImageChart(SymbolDataJsonReturn sym, Boolean isActive) : this()
		{
			this._sym = sym;
			this.isActiveSymbol = isActive;



		}

		/// <summary>
		/// Returns early when the view is not created, there is no image, or the fragment is
		/// detached.
		/// </summary>
		public void setImageBitmap(Bitmap img)
		{
			//setImageBitmap would raise a exception for image too large
			if (iv == null || img == null || this.Activity == null)
			{
				return;
			}
			this.Activity.RunOnUiThread(() =>
			{
				// Caught on the UI thread, where SetImageBitmap runs, and not around the post.
				try
				{
					iv.SetImageBitmap(img);
				}
				catch (Exception ex)
				{
				}
			});

		}

		public SymbolDataJsonReturn Symbol { get { return _sym; } }
		SymbolDataJsonReturn _sym = null;
		/// <summary>
		/// Restores the symbol and active flag before resolving ListService and hooking
		/// ActiveChart; a failed restore is reported and leaves _sym null.
		/// </summary>
		public override void OnCreate(Bundle savedInstanceState)
		{
			if (savedInstanceState is object)
			{
				try
				{
					string sym = savedInstanceState.GetString("sym");
					this._sym = JsonConvert.DeserializeObject<SymbolDataJsonReturn>(sym);
					this.isActiveSymbol = savedInstanceState.GetBoolean("isActiveSymbol");
				}
				catch (Exception ex)
				{
					Crashes.TrackError(ex);
				}
			}
			svc = DIService.Resolve<ListService>();
			loadActiveChart();
			base.OnCreate(savedInstanceState);
		}

		Boolean isActiveSymbol;
		ImageView iv;

		TextView price;
		TextView net;
		TextView pct;
		TextView asOf;

		ListService svc;
		ChartImageLoader loader;

		public override View OnCreateView(LayoutInflater inflater,
			ViewGroup container, Bundle savedInstanceState)
		{
			View view = inflater.Inflate(Resource.Layout
				.vp_chartitem, container, false);
			iv = view.FindViewById<ImageView>(Resource.Id.chartImage);
			price = view.FindViewById<TextView>(Resource.Id.chartprice);
			net = view.FindViewById<TextView>(Resource.Id.chartprice_net);
			pct = view.FindViewById<TextView>(Resource.Id.chartprice_pct);
			asOf = view.FindViewById<TextView>(Resource.Id.chartImageUpdated);        
			return view;
		
		}
		public override void OnSaveInstanceState(Bundle outState)
		{

			var savestring = JsonConvert.SerializeObject(_sym);
			outState.PutString("sym", savestring);
			// The keys "sym" and "isActiveSymbol" must match those read in OnCreate.
			outState.PutBoolean("isActiveSymbol", isActiveSymbol);


			base.OnSaveInstanceState(outState);
		}

		//we listen to chart property changes 
		//this is nec when chart is loaded in multiple fragments (portrait & land)
		async void ChartPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			//chart dirty must be true because symbol could have changed
			loader.setDirtyAndSignal();
			Log.Info("Chart Prop " + _sym.Sym + " active:" + isActiveSymbol.ToString());

		}

		public Boolean ActiveSymbol { get { return isActiveSymbol; } }
		/// <summary>
		/// Example: Pr 12.3, Net 1.5 and Perc 0.75 show "$12.30", "+1.50" and "+0.75%" in green; a
		/// negative Net gets no "+" and red text. A closed market also tells the loader. Failures
		/// leave the previous text in place.
		/// </summary>
		public async Task updatePriceData()
		{
			try
			{
				if (this.RootActivity() == null)
				{
					return;
				}
				var resp = await svc.SymbolQuote(this._sym.i, this.RootActivity().netWorkOffline);

				if (string.IsNullOrEmpty(resp.err) && resp.data is object)
				{
					if (this.Activity == null)
						return;
					this.Activity.RunOnUiThread(() =>
					{
						string posOffset = resp.data.Net >= 0 ? "+" : "";
						price.Text = "$" + resp.data.Pr.ToString("N2");
						net.Text = posOffset + resp.data.Net.ToString("N2");
						pct.Text = posOffset + resp.data.Perc.ToString("N2") + "%";
						Android.Graphics.Color col = (resp.data.Net >= 0) ? new Android.Graphics.Color(34, 121, 13) : new Android.Graphics.Color(130, 13, 13);
						net.SetTextColor(col);
						pct.SetTextColor(col);
						asOf.Text = resp.feed + " " + resp.asOf;
						if (!resp.marketOpen)
						{
							loader.setMarketClosed();
						}

					});
				}
			}
			catch (Exception ex)
			{
				//nothing to do here
			}
		}
		
		/// <summary>
		/// Stops any chart drawing in progress while the page is not in the foreground.
		/// </summary>
		public override void OnPause()
		{
			loader.Cancel();
			base.OnPause();
		}

		

		/// <summary>
		/// Resets state so the next OnStart starts clean: ActiveChart is re-hooked, the bitmap is
		/// released, and zeroed sizes make the next layout pass redraw.
		/// </summary>
		public override void OnStop()
		{
			try
			{
				//hack: 不加的话onStop后Destory中getRootActivity啥都没有。
				this.RootActivity();
				View.ViewTreeObserver.RemoveOnGlobalLayoutListener(this);
				AppStorage.ActiveChart.PropertyChanged -= ChartPropertyChanged;
				needLoadActiveChart = true;
				RecyleBMP();
				loader.Cancel();
				this.Unsubscribe();
				this.lastDrawnH = 0;
				this.lastDrawnW = 0;
			}
			catch (Exception ex)
			{
			}
			base.OnStop();
		}
		/// <summary>
		/// Guards against hooking ChartPropertyChanged twice, since both OnCreate and OnStart call
		/// loadActiveChart.
		/// </summary>
		bool needLoadActiveChart = true;


		private void loadActiveChart()
		{
			if (AppStorage.ActiveChart is object && needLoadActiveChart)
			{
				AppStorage.ActiveChart.PropertyChanged += ChartPropertyChanged;
				this.needLoadActiveChart = false;
			}
		}

		public override void OnAttach(Android.App.Activity activity)
		{
			var root = this.RootActivity();//对与这两个fragment
												   //不加的话不会为他们订阅root changed
			base.OnAttach(activity);
		}
		/// <summary>
		/// The quote fetch runs on a background task so OnStart does not wait for the network. The
		/// loader is marked dirty before its background task starts so the first pass draws.
		/// </summary>
		public override void OnStart()
		{

			View.ViewTreeObserver.AddOnGlobalLayoutListener(this);
			this.Subscribe<ActiveSymbol>(onSymbolShown);
			Task.Factory.StartNew(async () =>
			{
				await updatePriceData();
			});
			loadActiveChart();
			loader.setDirtyAndSignal();
			loader.startBGTask();

			base.OnStart();
		}
		public override void OnDestroy()
		{

			base.OnDestroy();

		}
		/// <summary>
		/// Symbols are matched by their i id; on a match the loader is marked dirty so the newly
		/// shown page redraws.
		/// </summary>
		private void onSymbolShown(ActiveSymbol cmd)
		{
			if (cmd.id == this._sym.i)
			{

				this.isActiveSymbol = true;
				this.loader.setDirtyAndSignal();
				//do not bother to setImageBitmap here because the bitmap will be set again on resume
			}
			else
			{
				this.isActiveSymbol = false;

			}
		}
		/// <summary>
		/// Clearing the ImageView keeps it from drawing a bitmap the loader has just released.
		/// </summary>
		private void RecyleBMP()
		{
			try
			{
				loader.RecycleBMP();
				iv.SetImageBitmap(null);
				iv.SetImageDrawable(null);

			}
			catch (Exception ex)
			{
			}

		}
		int lastDrawnW = 0;
		int lastDrawnH = 0;
		/// <summary>
		/// Example: a first layout at 1080x1500 stores that size and signals a redraw; later passes
		/// at the same size do nothing.
		/// </summary>
		public void OnGlobalLayout()
		{
			//this method is not called on rotation. 
			if (this.View != null)
			{
				if (this.View.Width != lastDrawnW || this.View.Height != lastDrawnH)
				{
					lastDrawnW = this.View.Width;
					lastDrawnH = this.View.Height;
					loader.setDirtyAndSignal();
					
				}

			}
		}
		object lockObj = new object();

	}
}
