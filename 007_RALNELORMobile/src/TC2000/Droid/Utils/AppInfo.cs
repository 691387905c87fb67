using Android.Content;
using RALNELOR.Mobile.Legacy;

namespace RALNELOR.Mobile.TC2000.Droid.Utils
{
    /// <summary>
    /// The installed app as the web services are told of it: package name, package version and
    /// the device it runs on.
    /// </summary>
    class AppInfo : IAppInfo
    {
        readonly Context context;
        readonly IDeviceInfo device;

        public AppInfo(Context context, DeviceInfo device)
        {
            this.context = context;
            this.device = device;
        }

        public string AppID
        {
            get { return context.PackageName; }
        }

        public string ClientVersion
        {
            get { return context.PackageManager.GetPackageInfo(context.PackageName, 0).VersionName; }
        }

        public IDeviceInfo Device
        {
            get { return device; }
        }
    }
}
