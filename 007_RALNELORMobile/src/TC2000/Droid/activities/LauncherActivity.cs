using Android.App;
using Android.OS;
using Android.Support.V4.View;
using RALNELOR.Mobile.TC2000.Droid.Utils;

namespace RALNELOR.Mobile.TC2000.Droid.activities
{
	/// <summary>
	/// First screen: a saved login goes straight to RootActivity, which re-authenticates it;
	/// otherwise the onboarding pages until they have been seen once, then the welcome screen.
	/// </summary>
	[Activity(Label = "@string/app_name", Icon = "@drawable/icon", Theme = "@style/DarkTheme", MainLauncher = true)]
	public class LauncherActivity : LoginActivityBase
	{
		protected override void OnCreate(Bundle savedInstanceState)
		{
			base.OnCreate(savedInstanceState);

			if (UserAuthentication.savedLoginResults() != null)
			{
				StartActivity(typeof(RootActivity));
				Finish();
			}
			else if (UserAuthentication.showOnboarding(this))
			{
				SetContentView(Resource.Layout.onboarding);
				var adapter = new OnboardingAdapter(this, new OnboardCatalog());
				// Set before the pager builds its pages, since the welcome page takes it when built.
				adapter.onWelcomeContinue = async email =>
				{
					await checkEmail(email);
					UserAuthentication.setOnboardingVersion(this);
				};
				FindViewById<ViewPager>(Resource.Id.onboardingPager).Adapter = adapter;
			}
			else
			{
				StartActivity(typeof(WelcomeActivity));
				Finish();
			}
		}
	}
}
