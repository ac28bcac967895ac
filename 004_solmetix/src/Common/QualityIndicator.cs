/*
 * Holds network-quality settings with built-in defaults. Load replaces them with DWORD values read
 * from the current user's registry key at Consts.REG_KEY_PATH.
 */
using Microsoft.Win32;
using System.Security.Cryptography.X509Certificates;
using System.Windows.Interop;
using solmetix;
using solmetix.definitions;
using solmetix.Log;
using solmetix.Sessions;
using solmetix.Utilities;

namespace common
{
    public class QualityIndicator
    {
        public int WarningMsgCoolDownTime { get; set; } = 360;
        public int ToleranceOfPingTime { get; set; } = 2 * 1000;

        public int AccetablePingTime { get; set; } = 500;
        public int PingAmountForTriggering { get; set; } = 10;

        /// <summary>
        /// By default ThresholdWeak is below ThresholdStrong. Load takes registry values as they
        /// come and does not check that order.
        /// </summary>
        public int ThresholdWeak { get; set; } = -79;
        public int ThresholdStrong { get; set; } = -65;

        public QualityIndicator()
        {
        }

        public bool HideUIUntilEndOfSession { get; set; } = false;
        public WarningBarState State { get; set; }
        /// <summary>
        /// Overwrites all six numeric settings, passing each registry read the same default its
        /// initializer uses. HideUIUntilEndOfSession and State are left as they are.
        /// </summary>
        public void Load()
        {
            using (CRegistry registry = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                WarningMsgCoolDownTime = registry.GetDWordValue("QICheckNetworkAfterDelay", 360);
                ToleranceOfPingTime = registry.GetDWordValue("QILimitOfPingDuration", 2000);

                AccetablePingTime = registry.GetDWordValue("QIGoodLimitOfPingDuration", 500);
                PingAmountForTriggering = registry.GetDWordValue("QISavedPingArraySize", 10);

                ThresholdWeak = registry.GetDWordValue("QIWiFiThresholdWeak", -79);
                ThresholdStrong = registry.GetDWordValue("QIWiFiThresholdStrong", -65);
            }
        }
    }
}
