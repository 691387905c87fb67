/*
 * Restores a login saved as JSON in the UserInfo preferences, installs it as the current auth, and
 * asks the user service to reauthenticate. On success it stores the refreshed credentials and
 * permissions. It also reads and writes string and boolean settings in one private preferences
 * file. An onboarding check compares a stored version there with ONBOARD_VERSION.
 */
using System;
using System.Threading.Tasks;
using Android.Content;
using Android.Content.Res;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RALNELOR.Mobile.Interfaces;
using RALNELOR.Mobile.Legacy;
using RALNELOR.Mobile.TC2000.Droid.Utils;
using Application = Android.App.Application;

namespace RALNELOR.Mobile.TC2000.Droid.Utils
{
    class UserAuthentication
    {

        private static readonly string PREFERENCES_FILE = "TC2000_PREF";
        /// <summary>
        /// Raising this value makes showOnboarding return true again for anyone who stored the old
        /// one.
        /// </summary>
        public static readonly string ONBOARD_VERSION = "1";

        public static bool authenticated()
        {

            return UserAuth.Current.Authenticated;
        }

        public static MobileAuth savedLoginResults() 
        {
            Context context = Application.Context;

            var prefs = context.GetSharedPreferences("UserInfo", FileCreationMode.Private);


            // A missing LoginResult key yields the empty default, which becomes a null return
            // instead of a deserialize call.
            var lastResult = prefs.GetString("LoginResult", "");

            if (!string.IsNullOrEmpty(lastResult))
            {
                return JsonConvert.DeserializeObject<MobileAuth>(lastResult);
            }

            return null;
        }


          public static async Task<bool> Reauthenticate(Context ctx)
        {
            

            var lastResult = savedLoginResults();

            if (lastResult != null)
            {


                var uservice = DIService.current.Resolve<UserService>();
                var appInfo = DIService.current.Resolve<IAppInfo>();

                // The saved credentials, with their original AuthDate, become the current auth
                // before the service call.
                UserAuth.SetAuth(lastResult.cid, lastResult.wid, lastResult.token, lastResult.dt, lastResult.rt, lastResult.AuthDate);


                var result = await uservice.ReAuthenticate(appInfo);

                // Success needs positive cid and wid and no error text; otherwise the saved
                // credentials set above remain the current auth.
                if (result.cid > 0 && result.wid > 0 && string.IsNullOrEmpty(result.err))
                {
                    // The refreshed auth is stamped with the current local time, while the restore
                    // above kept the saved date.
                    UserAuth.SetAuth(result.cid, result.wid, result.token, result.dt, result.rt, DateTime.Now);

                    UserAuth.Current.AddPermission("EasyScan", result.EasyScan);
                    UserAuth.Current.AddPermission("RT", result.rt);

                    return true;
                }
                else
                {
                    return false;
                }




            }

            return false;

        }

        public static string readSharedSetting(Context ctx, string settingName, string defaultValue)
        {
            ISharedPreferences sharedPref =
           ctx.GetSharedPreferences(PREFERENCES_FILE, FileCreationMode.Private);
            return sharedPref.GetString(settingName, defaultValue);
        }

        public static string getOnboardingVersion (Context ctx)
        {
            return readSharedSetting(ctx, "OBV", "");
        }

        public static bool showOnboarding(Context ctx) 
        {

            // An unset version reads as the default, which never equals ONBOARD_VERSION, so
            // onboarding shows on first run.
            return getOnboardingVersion(ctx) != ONBOARD_VERSION;

        }

        public static void setOnboardingVersion(Context ctx) 
        {
            saveSharedSetting(ctx, "OBV", ONBOARD_VERSION);
        }

        public static void saveSharedSetting(Context ctx, string settingName, string settingValue)
        {
            ISharedPreferencesEditor editor = ctx.GetSharedPreferences(PREFERENCES_FILE, FileCreationMode.Private).Edit();
            editor.PutString(settingName, settingValue);
            // Apply returns at once and writes in the background, but later reads in this process
            // already see the new value.
            editor.Apply();
        }

        /// <summary>
        /// String and boolean values share this file, so a key must keep one type, because
        /// Android's typed getters reject a value stored as another type.
        /// </summary>
        public static bool readSharedSetting(Context ctx, string settingName, bool defaultValue)
        {
            ISharedPreferences sharedPref = ctx.GetSharedPreferences(PREFERENCES_FILE, FileCreationMode.Private);
            return sharedPref.GetBoolean(settingName, defaultValue);
        }

        public static void saveSharedSetting(Context ctx, string settingName, bool settingValue)
        {
            ISharedPreferencesEditor editor = ctx.GetSharedPreferences(PREFERENCES_FILE, FileCreationMode.Private).Edit();
            editor.PutBoolean(settingName, settingValue);
            editor.Apply();
        }

      
        
        
    }
}
