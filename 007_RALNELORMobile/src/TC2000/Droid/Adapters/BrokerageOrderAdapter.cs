/*
 * Shows an account's orders in order_row rows. updateData swaps in a whole new list and tells the
 * view to redraw.
 */
using System.Collections.Generic;
using Android.App;
using Android.Views;
using Android.Widget;
using RALNELOR.Mobile.Massive;

namespace RALNELOR.Mobile.TC2000.Droid.Adapters
{
    /// <summary>
    /// Rows of an account's orders: symbol, side, quantity, order type and status.
    /// </summary>
    class BrokerageOrderAdapter : BaseAdapter<Order>
    {
        readonly Activity context;
        List<Order> items;

        public BrokerageOrderAdapter(Activity context, List<Order> items) : base()
        {
            this.context = context;
            this.items = items;
        }

        public void updateData(List<Order> data)
        {
            // Keeps the caller's list by reference. Later changes the caller makes to it appear at
            // the next redraw.
            items = data;
            NotifyDataSetChanged();
        }

        public override long GetItemId(int position)
        {
            // Ids are row positions, so they do not stay with an order when updateData changes the
            // list.
            return position;
        }

        public override int Count
        {
            get { return items.Count; }
        }

        public override Order this[int position]
        {
            get { return items[position]; }
        }

        public override View GetView(int position, View convertView, ViewGroup parent)
        {
            var item = items[position];
            // A recycled row has every text field overwritten below, so no values from a previous
            // order remain.
            View view = convertView ?? context.LayoutInflater.Inflate(Resource.Layout.order_row, parent, false);
            view.FindViewById<TextView>(Resource.Id.orderSymbol).Text = item.Symbol;
            view.FindViewById<TextView>(Resource.Id.orderSide).Text = item.Side.ToString();
            // "N0" rounds to a whole number with group separators, for example 1500 becomes
            // "1,500" under an English culture.
            view.FindViewById<TextView>(Resource.Id.orderQty).Text = item.Quantity.ToString("N0");
            view.FindViewById<TextView>(Resource.Id.orderType).Text = item.OrdrType.ToString();
            view.FindViewById<TextView>(Resource.Id.orderStatus).Text = item.Status.ToString();
            return view;
        }
    }
}
