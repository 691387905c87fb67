/*
 * Shows the profile-creation screen for the email held in UserAuth.Current.PendingEmail. It
 * submits a nickname and a password to the inherited service's Create call. A successful result
 * goes to handleSignIn, and a failure shows an alert. Enter on the nickname field moves focus to
 * the password field, and Enter there, or the create button, submits.
 */
using System;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Views;
using Android.Widget;
using Newtonsoft.Json;
using System.Threading.Tasks;
using RALNELOR.Mobile.Interfaces;
using RALNELOR.Mobile.Legacy;

namespace RALNELOR.Mobile.TC2000.Droid.activities
{
	[Activity(Label = "TC2000", NoHistory = false, Icon = "@drawable/icon", Theme = "@style/DarkTheme")]
	public class RegisterActivity : LoginActivityBase
	{
		EditText txtNickname;
		EditText pass1;
		TextView txtWelcome;

		protected override void OnCreate(Bundle savedInstanceState)
		{
			base.OnCreate(savedInstanceState);
			// Init calls FindViewById, so it has to run after base.OnCreate and must start with
			// SetContentView, otherwise the lookups find nothing.
			Init();

		}

		async Task Register()
		{
			ProgressDialog progress = new ProgressDialog(this);
			try
			{
				IAppInfo app = DIService.current.Resolve<IAppInfo>();
				progress.SetTitle("Signing In");
				progress.SetMessage("Please wait while signing in...");
				progress.Show();
				var txtName = FindViewById<TextView>(Resource.Id.txtRegisterNickname);
				var txtPass1 = FindViewById<TextView>(Resource.Id.txtRegisterPass2);
				var cbxTerms = FindViewById<CheckBox>(Resource.Id.cbxTerms);
				// The single password field is sent as both the password and its confirmation,
				// together with the terms checkbox state and the resolved app info.
				MobileAuth auth = await this.svc.Create(txtName.Text, UserAuth.Current.PendingEmail, txtPass1.Text, txtPass1.Text, cbxTerms.Checked, app);

				if (loginOk(auth))
					await this.handleSignIn(auth);
				else
					showAlert("Create Profile Failed", auth.err);
			}
			catch (Exception ex)
			{
				// Any exception, including one from handleSignIn, ends up here as an alert with
				// its message.
				this.showAlert("Error", ex.Message);
			}
			finally
			{
				// Runs on success, failure and exception alike, so the dialog never stays open.
				progress.Dismiss();
			}

		}

		void Init()
		{
			SetContentView(Resource.Layout.register);

			var btnCreate = FindViewById<Button>(Resource.Id.btnRegisterCreate);
			txtWelcome = FindViewById<TextView>(Resource.Id.txtWelcome);
			txtWelcome.Text = string.Format("Welcome {0}", UserAuth.Current.PendingEmail);
			this.txtNickname = FindViewById<EditText>(Resource.Id.txtRegisterNickname);
			pass1 = FindViewById<EditText>(Resource.Id.txtRegisterPass2);

			this.pass1.KeyPress += async (object sender, View.KeyEventArgs e) =>
			{

				// Only the Down action counts, so one Enter press, which also sends an Up event,
				// submits just once.
				if (e.Event.Action == Android.Views.KeyEventActions.Down && e.KeyCode == Keycode.Enter)
				{
					e.Handled = true;
					await Register();
				}
				else
				{
					// Marking other keys unhandled lets normal typing reach the field.
					e.Handled = false;
				}

			};

			this.txtNickname.KeyPress += (object sender, View.KeyEventArgs e) =>
			{
				if (e.Event.Action == Android.Views.KeyEventActions.Down && e.KeyCode == Keycode.Enter)
				{
					e.Handled = true;

					this.pass1.RequestFocus();

				}
				else
				{
					e.Handled = false;
				}

			};


			btnCreate.Click += async (object sender, EventArgs e) =>
			{
				await Register();
			};

			var btnCancel = FindViewById<TextView>(Resource.Id.btnRegisterCancel);
			btnCancel.Click += (object sender, EventArgs e) =>
			{
				// Cancel behaves exactly like the system back button.
				this.OnBackPressed();

			};

		}

	}
}
