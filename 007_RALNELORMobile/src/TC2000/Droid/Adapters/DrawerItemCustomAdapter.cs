/*
 * Shows a fixed array of drawer items, each as an icon and a label, using whatever row layout the
 * caller passes.
 */
using Android.App;
using Android.Views;
using Android.Widget;

namespace RALNELOR.Mobile.TC2000.Droid.Adapters
{
    /// <summary>
    /// Rows of the navigation drawer: icon and label, in the order of the array given.
    /// </summary>
    class DrawerItemCustomAdapter : BaseAdapter<DrawerItem>
    {
        readonly Activity context;
        /// <summary>
        /// The layout must contain imageViewIcon and textViewName, because GetView looks up both
        /// ids in every row.
        /// </summary>
        readonly int layoutResourceId;
        readonly DrawerItem[] data;

        public DrawerItemCustomAdapter(Activity context, int layoutResourceId, DrawerItem[] data) : base()
        {
            this.context = context;
            this.layoutResourceId = layoutResourceId;
            this.data = data;
        }

        public override long GetItemId(int position)
        {
            return position;
        }

        public override int Count
        {
            // The count comes straight from the array, so the number of rows is fixed for the
            // adapter's life.
            get { return data.Length; }
        }

        public override DrawerItem this[int position]
        {
            get { return data[position]; }
        }

        public override View GetView(int position, View convertView, ViewGroup parent)
        {
            // A recycled row gets both its icon and its text reset, so it never shows a previous
            // item's values.
            View view = convertView ?? context.LayoutInflater.Inflate(layoutResourceId, parent, false);
            view.FindViewById<ImageView>(Resource.Id.imageViewIcon).SetImageResource(data[position].icon);
            view.FindViewById<TextView>(Resource.Id.textViewName).Text = data[position].name;
            return view;
        }
    }
}
