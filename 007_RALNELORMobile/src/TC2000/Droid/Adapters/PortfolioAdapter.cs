/*
 * Shows an account's positions in portfolio_row rows. updateData either swaps in a whole new list
 * or merges fresh positions into a window of rows. In the merge, rows are matched by BFCID and
 * replaced in place. Items exposes the list that is currently shown.
 */
using System.Collections.Generic;
using Android.App;
using Android.Views;
using Android.Widget;
using RALNELOR.Mobile.Massive;

namespace RALNELOR.Mobile.TC2000.Droid.Adapters
{
    /// <summary>
    /// Rows of an account's positions, one column per header of the positions screen.
    /// </summary>
    class PortfolioAdapter : BaseAdapter<Position>
    {
        readonly Activity context;
        List<Position> items;

        public PortfolioAdapter(Activity context, List<Position> items) : base()
        {
            this.context = context;
            this.items = items;
        }

        public IEnumerable<Position> Items
        {
            // Returns the live list, not a snapshot, so it reflects any later merge.
            get { return items; }
        }

        public void updateData(List<Position> data)
        {
            items = data;
            NotifyDataSetChanged();
        }

        /// <summary>
        /// Puts the fresh positions into the rows start..end, matched by symbol id.
        /// </summary>
        public void updateData(IEnumerable<Position> data, int start, int end)
        {
            foreach (var fresh in data)
            {
                // Only rows start through end are checked, both inclusive, and the loop is also
                // clipped to the list's length. For example, start 2, end 4 and 3 rows checks only
                // row 2.
                for (int i = start; i <= end && i < items.Count; i++)
                {
                    // Every row in the window with a matching BFCID is replaced. A fresh position
                    // whose BFCID is not in the window is dropped.
                    if (items[i].BFCID == fresh.BFCID)
                        items[i] = fresh;
                }
            }
            // Redraws even when nothing matched.
            NotifyDataSetChanged();
        }

        public override long GetItemId(int position)
        {
            return position;
        }

        public override int Count
        {
            get { return items.Count; }
        }

        public override Position this[int position]
        {
            get { return items[position]; }
        }

        public override View GetView(int position, View convertView, ViewGroup parent)
        {
            var item = items[position];
            View view = convertView ?? context.LayoutInflater.Inflate(Resource.Layout.portfolio_row, parent, false);
            view.FindViewById<TextView>(Resource.Id.posSymbol).Text = item.Symbol;
            view.FindViewById<TextView>(Resource.Id.posShares).Text = item.TotalQuantity.ToString("N0");
            // "N2" keeps two decimals, so 12.5 becomes "12.50".
            view.FindViewById<TextView>(Resource.Id.posEntry).Text = item.AverageCost.ToString("N2");
            view.FindViewById<TextView>(Resource.Id.posPrice).Text = item.MarketPrice.ToString("N2");
            // Only a percent sign is appended. Negative values show their own minus sign, and
            // positive ones get no plus.
            view.FindViewById<TextView>(Resource.Id.posPct).Text = item.Pct.ToString("N2") + "%";
            view.FindViewById<TextView>(Resource.Id.posToday).Text = item.TodayPnL.ToString("N0");
            view.FindViewById<TextView>(Resource.Id.posUnreal).Text = item.UnrealizedPNL.ToString("N0");
            view.FindViewById<TextView>(Resource.Id.posUnrealPct).Text = item.UnrealizedPct.ToString("N2") + "%";
            return view;
        }
    }
}
