/*
 * Reports whether apps use the light theme, read from the user's Personalize key, and runs an
 * action under the current Windows identity's token, returning false on any exception.
 */
using System;
using System.Security.Principal;

namespace solmetix.Utilities
{
    public class SystemHelper
    {
        const string PERSONALIZE_PATH = @"Software\Microsoft\Windows\CurrentVersion\Themes\Personalize";
        const string PERSONALIZE_KEY_APPSUSELIGHTTHEME = "AppsUseLightTheme";

        public static bool IsAppsUseLightTheme()
        {
            CRegistry strReg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, PERSONALIZE_PATH);

            // A missing value or unreadable key reads as 1, so light theme is assumed; any other
            // stored number, such as 0, means dark.
            return strReg.GetDWordValue(PERSONALIZE_KEY_APPSUSELIGHTTHEME, 1) == 1;
        }

        public static bool ImpersonateAction(Action action)
        {
            try
            {
                using (var wi = WindowsIdentity.GetCurrent())
                {
                    // Exceptions thrown by the action itself are caught too, so false covers both
                    // impersonation failures and action failures.
                    WindowsIdentity.RunImpersonated(wi.AccessToken, action);
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }            
        }
    }
}
