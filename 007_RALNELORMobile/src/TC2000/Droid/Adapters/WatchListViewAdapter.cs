using System.Collections.Generic;
using Android.App;
using Android.Views;
using Android.Widget;
using RALNELOR.Mobile.Legacy;

namespace RALNELOR.Mobile.TC2000.Droid.Adapters
{
    /// <summary>
    /// Rows of a symbol list: symbol, price and percent change. Data is the first page's reply
    /// with the rows of every page loaded since.
    /// </summary>
    class WatchListViewAdapter : BaseAdapter<SymbolDataJsonReturn>
    {
        readonly Activity context;

        public WatchListViewAdapter(Activity context, JSONServiceResponse<List<SymbolDataJsonReturn>> data) : base()
        {
            this.context = context;
            Data = data;
        }

        public JSONServiceResponse<List<SymbolDataJsonReturn>> Data { get; private set; }

        /// <summary>
        /// Replaces every row with a newly loaded first page.
        /// </summary>
        public void updateData(JSONServiceResponse<List<SymbolDataJsonReturn>> data)
        {
            Data = data;
            NotifyDataSetChanged();
        }

        /// <summary>
        /// Puts fresh quotes into the rows start..end; the reply holds those rows' symbols in order.
        /// </summary>
        public void updateData(JSONServiceResponse<List<SymbolDataJsonReturn>> data, int start, int end)
        {
            for (int i = start; i <= end && i - start < data.data.Count && i < Data.data.Count; i++)
            {
                if (Data.data[i].i == data.data[i - start].i)
                    Data.data[i] = data.data[i - start];
            }
            NotifyDataSetChanged();
        }

        /// <summary>
        /// Adds the next page's rows after those shown and takes over its page numbers.
        /// </summary>
        public void appendPage(JSONServiceResponse<List<SymbolDataJsonReturn>> page)
        {
            Data.data.AddRange(page.data);
            Data.pgN = page.pgN;
            Data.pgs = page.pgs;
            NotifyDataSetChanged();
        }

        public void removeAt(int index)
        {
            Data.data.RemoveAt(index);
            NotifyDataSetChanged();
        }

        public override long GetItemId(int position)
        {
            return position;
        }

        public override int Count
        {
            get { return Data.data.Count; }
        }

        public override SymbolDataJsonReturn this[int position]
        {
            get { return Data.data[position]; }
        }

        public override View GetView(int position, View convertView, ViewGroup parent)
        {
            var item = Data.data[position];
            View view = convertView ?? context.LayoutInflater.Inflate(Resource.Layout.watchlist_row, parent, false);
            string sign = item.Perc >= 0 ? "+" : "";
            view.FindViewById<TextView>(Resource.Id.rowSymbol).Text = item.Sym;
            view.FindViewById<TextView>(Resource.Id.rowPrice).Text = item.Pr.ToString("N2");
            view.FindViewById<TextView>(Resource.Id.rowChange).Text = sign + item.Perc.ToString("N2") + "%";
            return view;
        }
    }
}
