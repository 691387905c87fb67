/*
 * show first loads the user's watchlists behind a progress indicator. If loading fails, it tracks
 * the error, shows a toast and stops. Otherwise it opens an AlertDialog listing the list names.
 * Picking a name calls AddSymbolToWL with that list's id and the symbol's id, then shows a toast
 * for success or failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Content;
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.TC2000.Droid.activities;
using Microsoft.AppCenter.Crashes;
using V7 = Android.Support.V7;

namespace RALNELOR.Mobile.TC2000.Droid
{
    /// <summary>
    /// Lets the user pick one of their watchlists and adds the symbol to it.
    /// </summary>
    class AddSymbolToWatchlistDialog
    {
        readonly SymbolDataJsonReturn sym;
        readonly IFragmentRoot root;
        readonly ListService svc = DIService.current.Resolve<ListService>();

        public AddSymbolToWatchlistDialog(SymbolDataJsonReturn sym, IFragmentRoot root)
        {
            this.sym = sym;
            this.root = root;
        }

        public async void show()
        {
            List<NameIDPair> lists;
            root.showProgress();
            try
            {
                lists = await svc.UserWatchListsAsync(root.netWorkOffline);
            }
            catch (Exception ex)
            {
                Crashes.TrackError(ex);
                root.Toast("Unable to load watchlists");
                return;
            }
            finally
            {
                // Runs before the catch's return as well, so the progress indicator is hidden
                // whether or not loading succeeds.
                root.hideProgress();
            }

            // root is cast to Context, so it must be an object that is also a Context, or the cast
            // throws.
            var dialog = new V7.App.AlertDialog.Builder((Context)root);
            dialog.SetTitle("Add " + sym.Sym + " to");
            dialog.SetItems(lists.Select(l => l.n).ToArray(), async (s, e) =>
            {
                // e.Which indexes the names array, which was built from lists in the same order,
                // so it picks the matching list.
                var list = lists[e.Which];
                var resp = await svc.AddSymbolToWL(list.i, sym.i.ToString(), root.netWorkOffline);
                // Counts as success only when data is true and err is null or empty.
                if (resp.data && string.IsNullOrEmpty(resp.err))
                    root.Toast("Added " + sym.Sym + " to " + list.n);
                else
                    root.Toast("Unable to add " + sym.Sym + " to " + list.n);
            });
            dialog.Create().Show();
        }
    }
}
