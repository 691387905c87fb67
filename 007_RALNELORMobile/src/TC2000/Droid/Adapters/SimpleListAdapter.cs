/*
 * Shows the names of NameIDPair items in simple_list_item rows. GetItem wraps each pair in an
 * ObjectWrapper so a Java-side caller can hand it back and have it cast back to a NameIDPair.
 */
using System.Collections.Generic;
using Android.App;
using Android.Views;
using Android.Widget;
using RALNELOR.Mobile.Legacy;

namespace RALNELOR.Mobile.TC2000.Droid.Adapters
{
    /// <summary>
    /// Rows of named items (lists, scans, accounts, templates) for list views and spinners.
    /// </summary>
    class SimpleListAdapter : BaseAdapter<NameIDPair>
    {
        readonly Activity context;
        /// <summary>
        /// The list reference is fixed for the adapter's life, and no method here notifies the view
        /// of changes.
        /// </summary>
        readonly List<NameIDPair> items;

        public SimpleListAdapter(Activity context, List<NameIDPair> items) : base()
        {
            this.context = context;
            this.items = items;
        }

        public override long GetItemId(int position)
        {
            return position;
        }

        public override int Count
        {
            get { return items.Count; }
        }

        public override NameIDPair this[int position]
        {
            get { return items[position]; }
        }

        public override Java.Lang.Object GetItem(int position)
        {
            // Each call creates a new wrapper, so two calls for the same row give different
            // wrapper objects around the same pair.
            return new ObjectWrapper<NameIDPair>(items[position]);
        }

        public override View GetView(int position, View convertView, ViewGroup parent)
        {
            View view = convertView ?? context.LayoutInflater.Inflate(Resource.Layout.simple_list_item, parent, false);
            // Only the pair's n is shown. Its i stays available through the indexer and GetItem.
            view.FindViewById<TextView>(Resource.Id.itemName).Text = items[position].n;
            return view;
        }
    }
}
