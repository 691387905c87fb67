/*
 * Shows the password step of sign-in for the email already held in UserAuth.Current.PendingEmail.
 * OnCreate clears stored login info and then builds the form. Pressing Enter in the password field
 * and tapping submit both read the password and pass it, with the pending email, to doSignin. The
 * back link runs the normal back action, and the forgot-password link asks svc to send a reset for
 * the pending email.
 */
using System;

using Android.App;

using Android.OS;
using Android.Widget;
using RALNELOR.Mobile.TC2000.Droid.activities;
using Android.Content;
using Android.Views;
using RALNELOR.Mobile.Legacy;

namespace RALNELOR.Mobile.TC2000.Droid
{
	/// <summary>
	/// NoHistory keeps this activity out of the back stack once the user leaves it.
	/// </summary>
	[Activity (Label = "TC2000", Icon = "@drawable/icon", Theme = "@style/DarkTheme", NoHistory=true)]
	public class LoginActivity : LoginActivityBase
	{
        private string _pendingEmail;

        protected override void OnCreate(Bundle bundle)
		{
            
            base.OnCreate(bundle);
            this.clearLoginInfo();
            setupLogin();
		}

        private void setupLogin()
        {
            SetContentView(Resource.Layout.Signin);

            var btnSubmit = FindViewById<Button>(Resource.Id.btn_submit);
            var welcomeText = FindViewById<TextView>(Resource.Id.welcometext);
			welcomeText.Text = $"Welcome {UserAuth.Current.PendingEmail}";
            var pwdText = FindViewById<TextView>(Resource.Id.pwd);
			var iAppInfo = DIService.current.Resolve<IAppInfo>();
			

			// Only an Enter key-down submits and is marked handled, so the key does not also reach
			// the field. Every other key is left unhandled so that normal typing still works.
			pwdText.KeyPress += async (object sender, View.KeyEventArgs e) => {
				if (e.Event.Action == KeyEventActions.Down && e.KeyCode == Keycode.Enter)
				{
					e.Handled = true;
					var pass = FindViewById<EditText>(Resource.Id.pwd).Text;
                    await doSignin(UserAuth.Current.PendingEmail, pass);
				}
				else
					e.Handled = false;
			};

			btnSubmit.Click += async (object sender, EventArgs e) =>
			{
				var pass = FindViewById<EditText>(Resource.Id.pwd).Text;
                await doSignin(UserAuth.Current.PendingEmail, pass);
			};
            
            FindViewById<TextView>(Resource.Id.goBack).Click += (object sender, EventArgs e) =>
            {
                OnBackPressed();
            };

			// The confirmation is shown only after ForgotPassword finishes; if it fails, no alert
			// is shown.
			FindViewById<TextView>(Resource.Id.forgotPassword).Click += async (object sender, EventArgs e) =>
            {
                var auth = await svc.ForgotPassword(UserAuth.Current.PendingEmail, iAppInfo);
                if (string.IsNullOrEmpty(auth.err))
                    showAlert("Password reset sent to " + UserAuth.Current.PendingEmail, ToastLength.Long);
            };
        }
    }
}
