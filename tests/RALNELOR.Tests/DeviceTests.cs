using System;
using System.IO;
using StandIn;

namespace RALNELOR.Tests
{
    // Tests that run the app on the stand-in device share process-wide settings, so they run one
    // at a time in this collection.
    [Collection("Device")]
    public class DeviceTests
    {
        [Fact]
        public void App_starts_on_the_device_and_shows_onboarding()
        {
            var data = Path.Combine(Path.GetTempPath(), "ralnelor-device-" + Guid.NewGuid().ToString("N"));
            using (var device = new Device(data))
            {
                var screen = device.Start();
                Assert.Contains("activity: LauncherActivity", screen);
                Assert.Contains("onboardingPager ViewPager page 0 of 5", screen);

                screen = device.Run("page onboardingPager 4");
                Assert.Contains("txtEmail EditText \"\" hint \"Email\"", screen);
                Assert.Contains("btnContinue Button \"Continue\"", screen);
            }
            Directory.Delete(data, true);
        }
    }
}
