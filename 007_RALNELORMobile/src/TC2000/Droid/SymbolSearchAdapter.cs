/*
 * Feeds symbol search results to an Android list view. updateData swaps in a new list and notifies
 * the view, and GetView fills one row per item with its name and symbol.
 */
using System.Collections.Generic;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;
using RALNELOR.Mobile.Legacy;

namespace RALNELOR.Mobile.TC2000.Droid
{
	class SymbolSearchAdapter : BaseAdapter<SymbolDataJsonReturn>
	{
		List<SymbolDataJsonReturn> _list;
		readonly Activity context;
		public SymbolSearchAdapter (Activity context) : base ()
		{
			_list = new List<SymbolDataJsonReturn> ();
			this.context = context;
		}

		/// <summary>
		/// The position doubles as the item ID, so an ID names a row slot, not a particular symbol,
		/// across updateData calls.
		/// </summary>
		public override long GetItemId (int position)
		{
			return position;
		}

		public override int Count {
			get { return _list.Count; }
		}

        /// <summary>
        /// Stores the passed list itself rather than a copy. NotifyDataSetChanged makes the list
        /// view query Count and GetView again.
        /// </summary>
        public void updateData(List<SymbolDataJsonReturn> lst)
        {
            _list = lst;
            NotifyDataSetChanged();
        }
        /// <summary>
        /// A recycled convertView is reused as is, so both text fields are always overwritten to
        /// clear the previous row's values.
        /// </summary>
        public override View GetView(int position, View convertView, ViewGroup parent)
        {
            var item = _list[position];
            View view = convertView; // re-use an existing view, if one is available
            if (view == null) // otherwise create a new one
                view = context.LayoutInflater.Inflate(Resource.Layout.symbol_search_item, parent, false);
            // The exchange view shows the item's nme field, and the sym view shows its Sym field.
            view.FindViewById<TextView>(Resource.Id.exchange).Text = item.nme;
            view.FindViewById<TextView>(Resource.Id.sym).Text = item.Sym;
            return view;
        }

        public override SymbolDataJsonReturn this[int position]
		{
			get { return _list [position]; }
		}
	}
}
