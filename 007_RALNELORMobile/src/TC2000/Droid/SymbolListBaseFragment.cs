/*
 * Gives symbol-list fragments a long-press context menu. A personal list gets ListContextMenu and
 * any other list gets DefaultListContext, and the menu header shows the pressed row's symbol.
 * "addtolist" opens AddSymbolToWatchlistDialog for that row, and "removefromlist" removes the
 * symbol from ActiveList. Subclasses fill adapter and ActiveList, and may override Rows to point
 * the menu at another adapter.
 */
using System;

using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.TC2000.Droid.Utils;
using RALNELOR.Mobile.TC2000.Droid.Adapters;
using Microsoft.AppCenter.Crashes;

namespace RALNELOR.Mobile.TC2000.Droid
{
    class SymbolListBaseFragment : BaseFragment
    {
        protected WatchListViewAdapter adapter;
        protected ListData ActiveList;
        // The rows the context menu acts on; a screen with another adapter returns its own.
        protected virtual BaseAdapter<SymbolDataJsonReturn> Rows => adapter;

        public override void OnCreateContextMenu(IContextMenu menu, View v, IContextMenuContextMenuInfo menuInfo)
        {
            try
            {
                MenuInflater inflater = Activity.MenuInflater;
                // A null ActiveList is treated as a list that is not personal.
                if (ActiveList != null && ActiveList.isPersonalList())
                {
                    inflater.Inflate(Resource.Menu.ListContextMenu, menu);
                }
                else
                {
                    inflater.Inflate(Resource.Menu.DefaultListContext, menu);
                }
                AdapterView.AdapterContextMenuInfo info = (AdapterView.AdapterContextMenuInfo)menuInfo;
                
                // When Rows is null or the row has no symbol, the menu still shows, only without a
                // header title.
                var sym = this.Rows?[info.Position].Sym;
                if(null == sym)
                {
                    return;
                }

                menu.SetHeaderTitle(sym);

            }
            catch (Exception ex)

            {
                Crashes.TrackError(ex);
            }
        }

        public override bool OnContextItemSelected(IMenuItem item)
        {
            AdapterView.AdapterContextMenuInfo info = (AdapterView.AdapterContextMenuInfo)item.MenuInfo;
            switch (item.ItemId)
            {
                case Resource.Id.addtolist:
                    var dialog = new AddSymbolToWatchlistDialog(Rows[info.Position], this.RootActivity());
                    dialog.show();
                    return true;
                case Resource.Id.removefromlist:
                    removeSymbol(info.Position);
                    return true;
                default:
                    return base.OnContextItemSelected(item);
            }
        }

        /// <summary>
        /// Indexes adapter rather than Rows, so the position must refer to the adapter's own rows.
        /// The server call is made before the local row is removed. Any exception, including one
        /// from a null ActiveList, shows the failure toast instead.
        /// </summary>
        void removeSymbol(int index)
        {
            try
            {
                var listSvc = DIService.current.Resolve<ListService>();
                var sym = adapter[index];
                // The symbol's numeric id i is sent as a string, together with the activity's
                // offline flag.
                listSvc.RemoveSymbolFromWL(ActiveList.ListID, sym.i.ToString(), this.RootActivity().netWorkOffline);
                adapter.removeAt(index);

                this.RootActivity().Toast($"Symbol {sym.Sym} removed");
            }
            catch (Exception ex)
            {
                Log.Error("Error Removing Symbol", ex);
                this.RootActivity().Toast("Unable to remove symbol");
            }
        }
    }
}
