using System;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Widget;
using Newtonsoft.Json;
using RALNELOR.Mobile.Interfaces;
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.TC2000.Droid.Utils;
using V7 = Android.Support.V7;

namespace RALNELOR.Mobile.TC2000.Droid.activities
{
	/// <summary>
	/// Shared steps of the sign-in screens: the e-mail check that picks sign-in or registration,
	/// the sign-in itself, and keeping a successful login so the next start re-authenticates.
	/// </summary>
	public class LoginActivityBase : V7.App.AppCompatActivity
	{
		protected UserService svc = DIService.current.Resolve<UserService>();

		protected override void OnCreate(Bundle savedInstanceState)
		{
			base.OnCreate(savedInstanceState);
			// Registered here because these screens resolve IAppInfo before RootActivity exists;
			// a second registration is ignored.
			DIService.current.registerSingleton<IAppInfo>(new AppInfo(this.BaseContext, new DeviceInfo()));
		}

		/// <summary>
		/// Forgets the saved login, so the next start does not re-authenticate. The pending e-mail
		/// in UserAuth stays, since the sign-in screens show it.
		/// </summary>
		protected void clearLoginInfo()
		{
			var prefs = Application.Context.GetSharedPreferences("UserInfo", FileCreationMode.Private);
			var editor = prefs.Edit();
			editor.Remove("LoginResult");
			editor.Apply();
		}

		protected void showAlert(string text, ToastLength length)
		{
			Toast.MakeText(this, text, length).Show();
		}

		protected void showAlert(string title, string message)
		{
			var alert = new V7.App.AlertDialog.Builder(this);
			alert.SetTitle(title);
			alert.SetMessage(message);
			alert.SetIcon(Android.Resource.Drawable.IcDialogAlert);
			alert.SetCancelable(true);
			alert.SetPositiveButton("Ok", (a, e) => { return; });
			if (!this.IsFinishing)
			{
				alert.Create().Show();
			}
		}

		protected bool loginOk(MobileAuth auth)
		{
			return auth.cid > 0 && auth.wid > 0 && string.IsNullOrEmpty(auth.err);
		}

		protected async Task doSignin(string email, string pass)
		{
			ProgressDialog progress = new ProgressDialog(this);
			try
			{
				progress.SetTitle("Signing In");
				progress.SetMessage("Please wait while signing in...");
				progress.Show();
				var auth = await svc.LoginAsync(email, pass, DIService.current.Resolve<IAppInfo>());
				if (loginOk(auth))
					await handleSignIn(auth);
				else
					showAlert("Sign In Failed", auth.err);
			}
			finally
			{
				progress.Dismiss();
			}
		}

		/// <summary>
		/// Makes the e-mail the pending one and asks the service whether it has a profile: a known
		/// e-mail signs in with its password, a new one registers.
		/// </summary>
		protected async Task checkEmail(string email)
		{
			UserAuth.SetPending(email);
			var auth = await svc.EmailExists(email, DIService.current.Resolve<IAppInfo>());
			switch (auth.LoginState)
			{
				case MobileAuth.SteppedLoginState_Enum.NeedAuthenticate:
					StartActivity(typeof(LoginActivity));
					break;
				case MobileAuth.SteppedLoginState_Enum.Signup:
					StartActivity(typeof(RegisterActivity));
					break;
				default:
					showAlert("Unable to continue", auth.err);
					break;
			}
		}

		/// <summary>
		/// Keeps the login where UserAuthentication.savedLoginResults reads it, installs it as the
		/// current session with its permissions, as Reauthenticate does, and opens the root screen.
		/// The push token came before anyone signed in, so it is registered again with this cid.
		/// </summary>
		protected Task handleSignIn(MobileAuth auth)
		{
			var prefs = Application.Context.GetSharedPreferences("UserInfo", FileCreationMode.Private);
			var editor = prefs.Edit();
			editor.PutString("LoginResult", JsonConvert.SerializeObject(auth));
			editor.Apply();

			UserAuth.SetAuth(auth.cid, auth.wid, auth.token, auth.dt, auth.rt, DateTime.Now);
			UserAuth.Current.AddPermission("EasyScan", auth.EasyScan);
			UserAuth.Current.AddPermission("RT", auth.rt);

			StartActivity(typeof(RootActivity));
			Finish();
			return Task.Run(() => MyFirebaseIIDService.SendRegistrationToServer(Application.Context, Firebase.Iid.FirebaseInstanceId.Instance.Token));
		}
	}
}
