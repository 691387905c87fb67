/*
 * Converts a shared color to an Android color, and fills a watchlist view state from a
 * JSON-serialized ShowWatchList. A null or empty string leaves the model unchanged.
 */
using System;
using Android.Graphics;
using Newtonsoft.Json;
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.Massive.ViewModel;
using RALNELOR.Mobile.TC2000.Droid.Commands;

namespace RALNELOR.Mobile.TC2000.Droid.Utils
{
    public static class Extensions
    {
        public static Android.Graphics.Color ToAndroidColor(this DefaultColor clr)
        {
            return new Android.Graphics.Color(clr.R, clr.G, clr.B);
        }

        public static void InitActiveWatchlist(this WatchListViewState model, string json)
        {

           
            try
            {

                if (!string.IsNullOrEmpty(json))
                {

                    var initArgs = JsonConvert.DeserializeObject<ShowWatchList>(json);

                    model.ListMode = initArgs.Mode;
                    model.ListName = initArgs.Title;
                    model.WatchlistID = initArgs.listID;

                    


                }

            }
           
            catch (Exception e)
            {
                Console.WriteLine(e);
                // The exception is only logged, then rethrown, so the caller still sees bad JSON
                // or other failures.
                throw;
            }
        }

    
    }
}
