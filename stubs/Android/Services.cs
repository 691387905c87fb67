// Stands in for AppCenter (Analytics, Crashes), Firebase instance ids and Azure notification hubs:
// events and errors go to the device's log; a hub registration is recorded and given an id.
using System;
using Android.App;
using Android.Content;

namespace Microsoft.AppCenter.Analytics
{
    public static class Analytics
    {
        public static void TrackEvent(string name) => ActivityThread.Log("I/Analytics: " + name);
    }
}

namespace Microsoft.AppCenter.Crashes
{
    public static class Crashes
    {
        public static void TrackError(Exception exception) => ActivityThread.Log("E/Crashes: " + exception);
    }
}

namespace Firebase.Iid
{
    public class FirebaseInstanceIdService : Service
    {
        public virtual void OnTokenRefresh() { }
    }

    public class FirebaseInstanceId : Java.Lang.Object
    {
        public static FirebaseInstanceId Instance { get; } = new FirebaseInstanceId();
        public string Token { get; internal set; }
    }
}

namespace WindowsAzure.Messaging
{
    public class Registration : Java.Lang.Object
    {
        internal Registration(string id) { RegistrationId = id; }
        public string RegistrationId { get; }
    }

    public class NotificationHub : Java.Lang.Object
    {
        readonly string path;
        public NotificationHub(string notificationHubPath, string connectionString, Context context) { path = notificationHubPath; }

        /// <summary>
        /// No service is contacted and the connection string is ignored: the registration id is a
        /// fresh random GUID, where the Azure client registers with the hub over the network.
        /// </summary>
        public Registration Register(string pnsHandle, params string[] tags)
        {
            var id = Guid.NewGuid().ToString("N");
            ActivityThread.Log("I/NotificationHub: " + id + " hub " + path + " token " + pnsHandle + " tags " + string.Join(",", tags));
            return new Registration(id);
        }
    }
}
