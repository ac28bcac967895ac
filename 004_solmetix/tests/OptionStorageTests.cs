using solmetix.ViewModel;
using Xunit;

namespace solmetix.Tests
{
    public class OptionStorageTests
    {
        // TabOptionConfig holds a field of a WPF type (ParentWindow) and doesn't load here: its
        // setters set the ClientFlags member of their SessionData and save the option through
        // SessionData.Preference, as this does on a SessionDataModel (whose ClientBaseSetting
        // reads the screens: it needs the display, as under xvfb-run). Every process reads these
        // options in ClientFlags.Init.
        [Fact]
        public void OptionSavedFromTheOptions_IsReadByClientFlagsInit()
        {
            var data = new SessionDataModel();
            ClientFlags flags = data.BaseSetting.ClientFlagsObj;
            bool fips = flags.EnableFIPS, legacy = flags.PerformanceOptionAASwMode;
            int fps = flags.PerformanceOptFPS;
            try
            {
                flags.EnableFIPS = !fips;
                data.Preference.SaveOption(SessionPreference.PreferenceOptionId.EnableFIPS, !fips);
                flags.PerformanceOptionAASwMode = !legacy;
                data.Preference.SaveOption(SessionPreference.PreferenceOptionId.PerformanceOptAASwMode, !legacy);
                flags.PerformanceOptFPS = fps + 1;
                data.Preference.SaveOption(SessionPreference.PreferenceOptionId.PerformanceOptFps, fps + 1);

                var next = new ClientFlags();
                next.Init();
                Assert.Equal(!fips, next.EnableFIPS);
                Assert.Equal(!legacy, next.PerformanceOptionAASwMode);
                Assert.Equal(fps + 1, next.PerformanceOptFPS);
            }
            finally
            {
                flags.EnableFIPS = fips;
                flags.PerformanceOptionAASwMode = legacy;
                flags.PerformanceOptFPS = fps;
                flags.SaveOption(ClientFlags.OptionId.EnableFIPS);
                flags.SaveOption(ClientFlags.OptionId.PerformanceOptionAASwMode);
                flags.SaveOption(ClientFlags.OptionId.PerformanceOptFPS);
            }
        }
    }
}
