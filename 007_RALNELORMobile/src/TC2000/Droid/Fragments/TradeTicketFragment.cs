/*
 * Order entry form for one symbol. The view sets up spinners for order type, side, time in force
 * and account; tapping submit builds an order from the controls, sends it to the broker and waits
 * up to 5 s for Broker_SubmitOrderResult to report the outcome, matched by ClientID. pendingOrder
 * marks an order in flight and blocks another submit until it is cleared. The result handler is
 * attached in OnStart and detached in OnStop, and a successful order closes the screen with a back
 * press.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Plugin.Connectivity;
using RALNELOR.Mobile.TC2000.Droid.Adapters;
using RALNELOR.Mobile.TC2000.Droid.activities;
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.Massive;
using RALNELOR.Mobile.Interfaces;
using RALNELOR.Mobile.TC2000.Droid.Utils;
using Android.App;
using Android.Graphics;
using Android.OS;
using Android.Views;
using Android.Widget;
using Object = Java.Lang.Object;

namespace RALNELOR.Mobile.TC2000.Droid.Fragments
{

    class TradeTicketFragment : BaseFragment
    {
        string _symbol;        
        int _accountID;
        /// <summary>
        /// MSFT's ID for the parameterless constructor; the symbol constructor sets its own.
        /// </summary>
        int _symbolID = 6363;
        View _view;

        Spinner _orderType;
        Spinner _TIF;
        Spinner _Account;
        Spinner _Side;

        EditText _Qty;
        EditText _Limit;
        TableRow _limitRow;

        /// <summary>
        /// Resolved as field initializers, so both services exist before either constructor body
        /// runs.
        /// </summary>
        protected UserService svc = DIService.current.Resolve<UserService>();
        IAppInfo appInfo = DIService.current.Resolve<IAppInfo>();

        SimpleListAdapter accountAdapter;
        List<NameIDPair> accounts;

        /// <summary>
        /// Set while an order waits for its reply; cleared by a matching reply or a timeout.
        /// </summary>
        Order pendingOrder = null;

        public TradeTicketFragment()
        {
            _symbol = "MSFT";
        }

        public TradeTicketFragment(string symbol, int symbolID, int accountID) : base()
        {
            _symbol = symbol;
            _symbolID = symbolID;
            _accountID = accountID;
        }


        public override void OnStart()
        {
            ClientPacketHandler.Broker.SubmitOrderResult += Broker_SubmitOrderResult;

            IFragmentRoot root = this.RootActivity();

            root.setTitle(_symbol, string.Empty);
            root.hideToolbar();

            //Init Account_Spinner
            LoadAccounts();

            base.OnStart();
        }

        public override void OnStop()
        {
            base.OnStop();
            ClientPacketHandler.Broker.SubmitOrderResult -= Broker_SubmitOrderResult;

        }

        /// <summary>
        /// A new event is made for each order sent, so a reply for an earlier order cannot end a
        /// later wait.
        /// </summary>
        AsyncAutoResetEvent reset;

        /// <summary>
        /// Time of the last submit tap, in SystemClock.ElapsedRealtime milliseconds.
        /// </summary>
        long lastPlaceOrderClicked;


        public override View OnCreateView(LayoutInflater inflater, ViewGroup container, Bundle savedInstanceState)
        {
            base.OnCreateView(inflater, container, savedInstanceState);

            RetainInstance = true;

            if (_view != null)
            {
                return _view;
            }


            _view = inflater.Inflate(Resource.Layout.TradeTicket, container, false);

            _Qty = _view.FindViewById<EditText>(Resource.Id.Qty);
            _limitRow = _view.FindViewById<TableRow>(Resource.Id.LimitRow);
            // Starts hidden; choosing Market later collapses it, and Limit shows it.
            _limitRow.Visibility = ViewStates.Invisible;

            _orderType = _view.FindViewById<Spinner>(Resource.Id.OrderType);
            // Subscribed before the adapter is set, so the first selection also sets the limit
            // row's visibility.
            _orderType.ItemSelected += orderTypeChanged;
            var orderTypeAdapter = ArrayAdapter.CreateFromResource(
                            _view.Context, Resource.Array.ordertype_Array, Resource.Layout.support_simple_spinner_dropdown_item);
            orderTypeAdapter.SetDropDownViewResource(Android.Resource.Layout.SimpleSpinnerDropDownItem);
            _orderType.Adapter = orderTypeAdapter;

            _Side = _view.FindViewById<Spinner>(Resource.Id.Side);
            var sideAdapter = ArrayAdapter.CreateFromResource(
                            _view.Context, Resource.Array.ordersides_Array, Resource.Layout.support_simple_spinner_dropdown_item);
            // Position 0 of this list is read as Buy and any other position as Sell in
            // orderFromUI.
            _Side.Adapter = sideAdapter;


            _TIF = _view.FindViewById<Spinner>(Resource.Id.TimeInForce);
            var durationAdapter = ArrayAdapter.CreateFromResource(
                            _view.Context, Resource.Array.orderduration_Array, Resource.Layout.support_simple_spinner_dropdown_item);
            durationAdapter.SetDropDownViewResource(Android.Resource.Layout.SimpleSpinnerDropDownItem);
            _TIF.Adapter = durationAdapter;
            _TIF.ItemSelected += TIFChanged;

            _Limit = _view.FindViewById<EditText>(Resource.Id.LimitPrice);

            _Account = _view.FindViewById<Spinner>(Resource.Id.Account);




            Button submitOrder = _view.FindViewById<Button>(Resource.Id.SubmitOrder);
            submitOrder.Click += async (object sender, EventArgs e) =>
            {
                //prevent double clicks

                if ((SystemClock.ElapsedRealtime() - lastPlaceOrderClicked) < 1000)
                {
                    return;
                }

                lastPlaceOrderClicked = SystemClock.ElapsedRealtime();

                // While an order is waiting, taps do nothing.
                if (pendingOrder == null)
                {
                    string currText = submitOrder.Text;
                    submitOrder.Text = "Sending...";
                    submitOrder.Enabled = false;
                    // The button stays disabled and relabeled until sendOrder returns, on a reply
                    // or after the 5 s timeout.
                    await sendOrder();
                    submitOrder.Enabled = true;
                    submitOrder.Text = currText;
                }
            };

            return _view;
        }

        private async Task sendOrder()
        {
            try
            {
                // Only a FormatException from the controls is caught here; other errors from
                // building the order propagate.
                pendingOrder = orderFromUI();
            }
            catch (FormatException)
            {
                this.RootActivity().Toast("Order Failed:The quantity and limit price must be numbers.");
                return;
            }
            reset = new AsyncAutoResetEvent(false);
            ClientPacketHandler.Broker.SubmitOrder(pendingOrder);
            try
            {
                // WaitAsync returns false after 5000 ms; clearing pendingOrder then allows a new
                // order even though the first may still have gone through.
                var result = await reset.WaitAsync(5000);
                if (result == false)
                {
                    this.RootActivity().Toast("Order Timeout. Check your order status");
                    pendingOrder = null;
                }
            }
            catch(Exception e)
            {
            }
        }

        private void Broker_SubmitOrderResult(Order result, bool success, string message)
        {
            // Replies that arrive while nothing is pending are ignored.
            if (result == null || pendingOrder == null)
            {
                return;
            }
            // Only the reply for this fragment's own order, matched by ClientID, is acted on.
            if (result.ClientID == pendingOrder.ClientID)
            {
                string messageToShow = success ? "Order Placed" : "Order Failed:" + message;
                //Show Toast
                this.RootActivity().Toast(messageToShow);
                // Ends the wait in sendOrder before pendingOrder is cleared.
                reset.Set();
                pendingOrder = null;
                if (success)
                {
                    // On success the back press runs on the UI thread and leaves the ticket.
                    Activity.RunOnUiThread(Activity.OnBackPressed);
                }
            }
        }

        public Order orderFromUI()
        {
            Order order = Order.NewOrder();
            order.Symbol = _symbol;
            order.BFCID = _symbolID;
            // Convert.ToDecimal throws FormatException on blank or non-numeric text; sendOrder
            // then sends nothing.
            order.Quantity = Convert.ToDecimal(_Qty.Text);
            // The account comes from the spinner selection and is parsed from the pair's ID text.
            order.AccountID = Convert.ToInt32(accounts[_Account.SelectedItemPosition].i);
            order.OrdrType = OrderTypeForIndex(_orderType.SelectedItemPosition);
            if (order.OrdrType == IOrder.OrderTypeEnum.Limit)
                order.LimitPrice = Convert.ToDecimal(_Limit.Text);
            order.TimeInForce = TIFForIndex(_TIF.SelectedItemPosition);
            order.Side = _Side.SelectedItemPosition == 0 ? IOrder.OrderSide.Buy : IOrder.OrderSide.Sell;
            // Source is "Mobile-" followed by the device platform, a space and the device model.
            order.Source = "Mobile-" + appInfo.Device.Platform.ToString() + " " + appInfo.Device.Model;
            return order;
        }

        public void setData(List<NameIDPair> data)
        {
            SimpleListAdapter adapter = new SimpleListAdapter(this.Activity, data);
            // A new adapter replaces the old one on each call, so the spinner selection resets.
            _Account.Adapter = adapter;
        }

        public void LoadAccounts()
        {
            // Called on every OnStart, so the account list is rebuilt from the broker each time
            // the screen starts.
            var allAccounts = ClientPacketHandler.Broker.AllAccounts();
            accounts = allAccounts.Select(x => new NameIDPair { n = x.Name, i = x.ID.ToString() }).ToList();

            setData(accounts);
        }


        private void TIFChanged(object sender, AdapterView.ItemSelectedEventArgs e)
        {
            //TIF in Order Entry does nothing
        }


        private void orderTypeChanged(object sender, AdapterView.ItemSelectedEventArgs e)
        {

            ConfigureUIForOrderType(OrderTypeForIndex(e.Position));

        }

        void ConfigureUIForOrderType(IOrder.OrderTypeEnum type)
        {
            // Only Market and Limit change the limit row; the other types leave its visibility as
            // it was.
            switch (type)
            {
                case IOrder.OrderTypeEnum.Market:
                    _limitRow.Visibility = ViewStates.Gone;
                    break;
                case IOrder.OrderTypeEnum.Limit:
                    _limitRow.Visibility = ViewStates.Visible;
                    break;
            }

        }
        /// <summary>
        /// Must follow the order of orderduration_Array; any other index falls back to DAY.
        /// </summary>
        IOrder.TIFEnum TIFForIndex(int idx)
        {
            switch (idx)
            {
                case 0:
                    return IOrder.TIFEnum.DAY;
                case 1:
                    return IOrder.TIFEnum.PointAndFigure;
                case 2:
                    return IOrder.TIFEnum.GTD;
                case 3:
                    return IOrder.TIFEnum.GTC;
                default:
                    return IOrder.TIFEnum.DAY;
            }
        }
        /// <summary>
        /// Must follow the order of ordertype_Array, e.g. index 4 gives StopLimit; any unknown
        /// index falls back to Market.
        /// </summary>
        IOrder.OrderTypeEnum OrderTypeForIndex(int idx)
        {
            switch (idx)
            {
                case 0:
                    return IOrder.OrderTypeEnum.Market;
                case 1:
                    return IOrder.OrderTypeEnum.Limit;
                case 2:
                    return IOrder.OrderTypeEnum.Stop;
                case 3:
                    return IOrder.OrderTypeEnum.TrailingStop;
                case 4:
                    return IOrder.OrderTypeEnum.StopLimit;
                case 5:
                    return IOrder.OrderTypeEnum.TrailingStopLimit;
                default:
                    return IOrder.OrderTypeEnum.Market;
            }
        }
    }

}
