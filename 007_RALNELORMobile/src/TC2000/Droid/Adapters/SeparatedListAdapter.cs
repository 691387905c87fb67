using System.Collections.Generic;
using System.Linq;
using Android.App;
using Android.Views;
using Android.Widget;

namespace RALNELOR.Mobile.TC2000.Droid.Adapters
{
    /// <summary>
    /// Sections of rows, each under a header row; positions count the headers.
    /// </summary>
    class SeparatedListAdapter : BaseAdapter
    {
        readonly Activity context;
        readonly List<KeyValuePair<string, BaseAdapter>> sections = new List<KeyValuePair<string, BaseAdapter>>();

        public SeparatedListAdapter(Activity context) : base()
        {
            this.context = context;
        }

        /// <summary>
        /// A section without rows is left out, header and all.
        /// </summary>
        public void AddSection(string header, BaseAdapter adapter)
        {
            if (adapter.Count == 0)
                return;
            sections.Add(new KeyValuePair<string, BaseAdapter>(header, adapter));
            NotifyDataSetChanged();
        }

        /// <summary>
        /// Finds the section of a position; index is -1 for the section's header.
        /// </summary>
        KeyValuePair<string, BaseAdapter> locate(int position, out int index)
        {
            foreach (var section in sections)
            {
                if (position <= section.Value.Count)
                {
                    index = position - 1;
                    return section;
                }
                position -= section.Value.Count + 1;
            }
            throw new System.ArgumentOutOfRangeException(nameof(position));
        }

        public override int Count
        {
            get { return sections.Sum(s => s.Value.Count + 1); }
        }

        public override long GetItemId(int position)
        {
            return position;
        }

        public override Java.Lang.Object GetItem(int position)
        {
            int index;
            var section = locate(position, out index);
            return index < 0 ? new ObjectWrapper<string>(section.Key) : section.Value.GetItem(index);
        }

        public override bool AreAllItemsEnabled()
        {
            return false;
        }

        public override bool IsEnabled(int position)
        {
            int index;
            locate(position, out index);
            return index >= 0;
        }

        /// <summary>
        /// Rows are built afresh, since a recycled view may be a header or a row.
        /// </summary>
        public override View GetView(int position, View convertView, ViewGroup parent)
        {
            int index;
            var section = locate(position, out index);
            if (index >= 0)
                return section.Value.GetView(index, null, parent);

            View view = context.LayoutInflater.Inflate(Resource.Layout.list_header, parent, false);
            view.FindViewById<TextView>(Resource.Id.headerTitle).Text = section.Key;
            return view;
        }
    }
}
