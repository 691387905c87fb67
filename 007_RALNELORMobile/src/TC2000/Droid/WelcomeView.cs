using System;
using Android.Content;
using Android.Util;
using Android.Views;
using Android.Widget;

namespace RALNELOR.Mobile.TC2000.Droid
{
    /// <summary>
    /// The e-mail step of signing in: an e-mail field and a continue button that hands the
    /// e-mail to onContinue. Used by the welcome layout and as the onboarding pager's last page.
    /// </summary>
    public class WelcomeView : LinearLayout
    {
        public event Action<string> onContinue;

        EditText email;

        public WelcomeView(Context context, IAttributeSet attrs) : base(context, attrs)
        {
            var inflater = (LayoutInflater)context.GetSystemService(Context.LayoutInflaterService);
            inflater.Inflate(Resource.Layout.welcome_email, this, true);

            email = FindViewById<EditText>(Resource.Id.txtEmail);
            FindViewById<Button>(Resource.Id.btnContinue).Click += (object sender, EventArgs e) =>
            {
                onContinue?.Invoke(email.Text);
            };
        }
    }
}
