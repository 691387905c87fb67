/*
 * Runs as an Android service that receives Firebase instance-ID token refreshes and registers the
 * new token with an Azure Notification Hub. The registration is tagged with the current user's
 * cid. OnTokenRefresh reads the token and passes it to SendRegistrationToServer. That method is
 * internal static, so other code in the assembly can register a token with any Context. Both
 * methods report exceptions to App Center Crashes and then swallow them, so a failed registration
 * has no other visible effect.
 */
using Android.App;
using Android.Util;
using Firebase.Iid;
using System.Net.Http;
using System;

using WindowsAzure.Messaging;
using RALNELOR.Mobile.Legacy;
using Microsoft.AppCenter.Analytics;
using Microsoft.AppCenter.Crashes;

namespace RALNELOR.Mobile.TC2000.Droid
{
    [Service]
    [IntentFilter(new[] { "com.google.firebase.INSTANCE_ID_EVENT" })]
    public class MyFirebaseIIDService : FirebaseInstanceIdService
    {
        const string TAG = "MyFirebaseIIDService";
        // Called when the token changes; the token is read from the shared FirebaseInstanceId
        // instance.
        public override void OnTokenRefresh()
        {
            try
            {
                var refreshedToken = FirebaseInstanceId.Instance.Token;
                Android.Util.Log.Debug(TAG, "FCM token refreshed");
                SendRegistrationToServer(this, refreshedToken);
            }
            catch (Exception ex)
            {
                Crashes.TrackError(ex);
            }
        }



        internal static void SendRegistrationToServer(Android.Content.Context context, string token)
        {
            try
            {
                // Register with Notification Hubs
                var NotificationHubName = "tc2000_notification_production";
                string ConnectionString = "Endpoint=sb://YOUR_NAMESPACE.servicebus.windows.net/;SharedAccessKeyName=DefaultListenSharedAccessSignature;SharedAccessKey=YOUR_SHARED_ACCESS_KEY";
                var hub = new NotificationHub(NotificationHubName, ConnectionString, context);

                var tags = new System.Collections.Generic.List<string>() { };
                // The user's cid is the only tag, so the registration is keyed to that user.
                tags.Add(UserAuth.Current.cid.ToString());

                // Register runs synchronously on the calling thread and returns the hub's
                // registration, whose ID is logged and sent to App Center Analytics.
                var registration = hub.Register(token, tags.ToArray());
                var regID = registration.RegistrationId;
                Android.Util.Log.Debug(TAG, $"Successful registration of ID {regID}");
                Analytics.TrackEvent($"Notification Registration of {regID} for {UserAuth.Current.cid}");
            }
            catch (Exception ex)
            {
                Crashes.TrackError(ex);
            }
        }

    }
}
