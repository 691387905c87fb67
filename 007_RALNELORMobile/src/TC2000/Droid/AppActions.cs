/*
 * Declares an empty class whose only member is a parameterless constructor that does nothing.
 */
using Android.Content;
using RALNELOR.Mobile.Legacy;
using Newtonsoft.Json;
using Android.App;
using RALNELOR.Mobile.TC2000.Droid.Commands;
using RALNELOR.Mobile.Massive.ViewModel;
using RALNELOR.Mobile.TC2000.Droid.Utils;

namespace RALNELOR.Mobile.TC2000.Droid
{
    class AppActions
    {
        public AppActions()
        {
        }
    }
}
