using Android.OS;
using Android.Provider;
using RALNELOR.Mobile.Legacy;
using Application = Android.App.Application;

namespace RALNELOR.Mobile.TC2000.Droid.Utils
{
    /// <summary>
    /// The phone as the web services are told of it: its Android id, model and OS release.
    /// </summary>
    class DeviceInfo : IDeviceInfo
    {
        public string DeviceID
        {
            get { return Settings.Secure.GetString(Application.Context.ContentResolver, Settings.Secure.AndroidId); }
        }

        public string Model
        {
            get { return Build.Model; }
        }

        public string Version
        {
            get { return Build.VERSION.Release; }
        }

        public IDeviceInfo.PlatformEnum Platform
        {
            get { return IDeviceInfo.PlatformEnum.Android; }
        }
    }
}
