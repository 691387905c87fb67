/*
 * Shows the welcome screen. On creation it calls clearLoginInfo, loads the welcome layout and
 * hands the email from the view's onContinue event to checkEmail from the login base class.
 */
using System;

using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;
using Android.Util;
using Android.Views;
using Android.Widget;

using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.TC2000.Droid.activities;

namespace RALNELOR.Mobile.TC2000.Droid
{
    [Activity(Label = "TC2000", NoHistory = false, Icon = "@drawable/icon", Theme = "@style/DarkTheme")]
    public class WelcomeActivity : LoginActivityBase
    {
        private string _pendingEmail;

        protected override void OnCreate(Bundle bundle)
        {
            base.OnCreate(bundle);

            // Runs on every creation of this activity, including re-creation by the system, before
            // the layout is set.
            clearLoginInfo();

            SetContentView (Resource.Layout.welcome);

            var welcomeView = FindViewById<WelcomeView>(Resource.Id.welcome_view);

            // The async lambda returns control to the event's sender at checkEmail's first
            // incomplete await, so the sender does not wait for the check to finish.
            welcomeView.onContinue += async email =>
            {
                await checkEmail(email);
            };
        }
    }
}
