/*
 * Follows a user from the first start to the root screen with AppSession, whose Run takes device
 * commands and returns the screen text. Most tests call SignUp first to get a signed-in user,
 * while the others drive onboarding and registration themselves. Some tests edit files in the
 * session's DataFolder or stop the server to reach the expiry, refusal and error paths.
 */
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading;

namespace RALNELOR.Tests
{
    // The jobs of the first start, sign-in and root screen, run on the stand-in device against the server stand-in.
    [Collection("Device")]
    public class SignInJobsTests
    {
        [Fact]
        public void First_start_goes_from_onboarding_through_the_email_check_and_is_not_shown_again()
        {
            using var s = new AppSession();
            // Without SignUp, a new session opens on the first of five onboarding pages.
            Assert.Contains("onboardingPager ViewPager page 0 of 5", s.Screen);
            // The last page, 4, holds the email field.
            Assert.Contains("txtEmail EditText \"\" hint \"Email\"", s.Run("page onboardingPager 4"));
            // An email that has no account leads to registration.
            Assert.Contains("activity: RegisterActivity", s.Run("type txtEmail ann@example.test", "tap btnContinue"));
            var again = s.Run("restart");
            // After a restart the app skips onboarding and opens on the welcome screen.
            Assert.Contains("activity: WelcomeActivity", again);
            Assert.DoesNotContain("onboardingPager", again);
        }

        [Fact]
        public void Register_shows_a_refusal_then_creates_the_account_on_enter()
        {
            using var s = new AppSession();
            var refused = s.Run("page onboardingPager 4", "type txtEmail ann@example.test", "tap btnContinue", "tap cbxTerms", "tap btnRegisterCreate");
            Assert.Contains("dialog: Create Profile Failed", refused);
            // Ticking the terms without entering a password brings back the server's refusal.
            Assert.Contains("message: An email and a password are required.", refused);
            // Pressing enter in the second password field submits the form, just as the create
            // button does.
            var root = s.Run("dialog 0", "type txtRegisterNickname Ann", "type txtRegisterPass2 secret1", "key txtRegisterPass2 enter");
            Assert.Contains("activity: RootActivity", root);
            Assert.Contains("title: WatchLists", root);
        }

        [Fact]
        public void Sign_in_refuses_a_wrong_password_sends_a_reset_goes_back_and_signs_in()
        {
            using var s = new AppSession();
            s.SignUp();
            // Drawer entry 6 is Sign Out; the welcome screen that follows greets the typed email.
            Assert.Contains("welcometext TextView \"Welcome ann@example.test\"", s.Run("drawer 6", "type txtEmail ann@example.test", "tap btnContinue"));
            Assert.Contains("toast: Password reset sent to ann@example.test", s.Run("tap forgotPassword"));
            var wrong = s.Run("type pwd wrong", "tap btn_submit");
            Assert.Contains("activity: LoginActivity", wrong);
            Assert.Contains("dialog: Sign In Failed\n  message: Invalid email or password.", wrong);
            Assert.Contains("activity: WelcomeActivity", s.Run("dialog 0", "tap goBack"));
            var root = s.Run("tap btnContinue", "type pwd secret1", "key pwd enter");
            Assert.Contains("activity: RootActivity", root);
            Assert.Contains("title: WatchLists", root);
            // A reset request that fails is not reported as sent.
            s.Run("drawer 6", "type txtEmail ann@example.test", "tap btnContinue");
            s.Server.Stop();
            // With the server stopped the request fails, and no success toast is shown.
            Assert.DoesNotContain("Password reset sent", s.Run("tap forgotPassword"));
        }

        [Fact]
        public void Restart_with_a_saved_login_reauthenticates_and_a_refused_token_goes_to_welcome()
        {
            using var s = new AppSession();
            s.SignUp();
            s.Run("item mainList 0");
            // A login saved more than five days ago: the stored list comes back and, after the
            // re-login, the screen still answers.
            var prefs = Path.Combine(s.DataFolder, "shared_prefs", "UserInfo.xml");
            // The regex replaces only the quoted AuthDate value, whatever it held, so the saved
            // login becomes older than five days.
            File.WriteAllText(prefs, Regex.Replace(File.ReadAllText(prefs), "\"AuthDate\":\"[^\"]*\"", "\"AuthDate\":\"2020-01-01T00:00:00\""));
            using (var relogins = new RequestCounter("UPDATELOGIN"))
            {
                // The restart shows the stored list the session had open.
                Assert.Contains("title: My Watchlist", s.Run("restart"));
                // Create, start and resume each find the session expired; one re-login serves them.
                Assert.Equal(1, relogins.Count);
            }
            Assert.Contains("title: My Watchlist", s.Run("drawer 0", "item mainList 0"));
            // Signing in elsewhere replaces the token the device saved.
            new HttpClient().PostAsync(s.Server.AppUrl + "MobileApi/LOGIN", new FormUrlEncodedContent(new System.Collections.Generic.Dictionary<string, string> { ["u"] = "ann@example.test", ["p"] = "secret1" })).Wait();
            Assert.Contains("activity: WelcomeActivity", s.Run("restart"));
            // Back from the welcome screen leaves the app, with no activity left open.
            Assert.Contains("activity: none", s.Run("back"));
        }

        [Fact]
        public void Root_screen_has_its_drawer_loads_chart_templates_and_goes_back()
        {
            using var s = new AppSession();
            Assert.Contains("toolbar Toolbar \"WatchLists\"", s.SignUp());
            // Opening a chart shows the chart templates the root screen loaded, with the first one
            // selected.
            Assert.Contains("template Spinner selected 0 \"Price and Volume\" of: Price and Volume | Moving Averages | Momentum", s.Run("drawer 4", "item wsList 0"));
            Assert.Contains("title: Forex", s.Run("back"));
            Assert.Contains("title: WatchLists", s.Run("back"));
            // A third back, on the root screen, opens the drawer instead of leaving the app.
            var drawer = s.Run("back");
            Assert.Contains("drawer open", drawer);
            Assert.Contains("[6] Sign Out", drawer);
        }

        [Fact]
        public void About_shows_the_app_version_phone_model_and_os_version()
        {
            using var s = new AppSession();
            s.SignUp();
            Assert.Contains("message: App Version: 1.0\n    Phone Model: Stand-in device\n    OS Version: 9", s.Run("drawer 7"));
        }

        [Fact]
        public void Sign_out_shows_welcome_and_clears_the_saved_login()
        {
            using var s = new AppSession();
            s.SignUp();
            Assert.Contains("activity: WelcomeActivity", s.Run("drawer 6"));
            // The saved login is gone, so a restart does not sign in again.
            Assert.Contains("activity: WelcomeActivity", s.Run("restart"));
        }

        [Fact]
        public void Push_token_is_registered_again_with_the_users_cid_after_sign_in()
        {
            using var s = new AppSession();
            // The push token the device wrote at start, read before sign-in.
            var token = File.ReadAllText(Path.Combine(s.DataFolder, "push-token"));
            s.SignUp();
            var log = File.ReadAllText(Path.Combine(s.DataFolder, "device.log"));
            // The log must show the token sent again with a positive number as its tags, followed
            // by the registration line.
            Assert.Matches("token " + token + " tags [1-9][0-9]*\\s+\\S+ D/MyFirebaseIIDService: Successful registration of ID \\w+", log);
        }

        [Fact]
        public void App_log_keeps_the_lines_and_storage_errors()
        {
            using var s = new AppSession();
            // A lone brace is not a valid template file, so loading the user templates during
            // sign-up fails and is logged.
            File.WriteAllText(Path.Combine(s.DataFolder, "files", "UserTemplates.txt"), "{");
            s.SignUp();
            // Single requires exactly one file matching *-log.txt.
            var log = File.ReadAllText(Directory.GetFiles(Path.Combine(s.DataFolder, "files"), "*-log.txt").Single());
            Assert.Matches(@"\[ERROR\] .* loadUserTemplates failed ", log);
        }
    }
}
