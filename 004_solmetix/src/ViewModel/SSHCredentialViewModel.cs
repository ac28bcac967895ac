/*
 * Specialises the credential view model for SSH sessions: it fixes the session type, background
 * and default port, and keeps a dictionary of known credentials whose names feed a bindable user
 * list.
 */
namespace solmetix.ViewModel
{
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Windows;
    using System.Windows.Media;
    using solmetix.Iris;
    using solmetix.Sessions;
    using static solmetix.Sessions.SSHDef;

    public class SSHCredentialViewModel : OSCViewModel
    {
        public ObservableCollection<string> UserList { get; set; }
        public Dictionary<int, Credential> Users { get; set; }

        public SSHCredentialViewModel()
        {
            UserList = new ObservableCollection<string>();
            Users = new Dictionary<int, Credential>();
            ShowUserList = true;
            BackgroundColor = new SolidColorBrush(Color.FromRgb(4, 11, 54));
            // Set in the constructor, before any OS assignment, so the OS setter later applies the
            // SSH icon and hint texts.
            SessionType = SessionTypeDefs.Ssh;
            Port = 22;
        }

        /// <summary>
        /// With no users the method clears the list, hides it and returns early.
        /// </summary>
        public void RegenUserList()
        {
            if (Users.Count == 0)
            {
                UserList.Clear();
                ShowUserList = false;
                return;
            }

            UserList.Clear();
            // Names are added in the dictionary's enumeration order, not sorted by key.
            foreach (var user in Users)
            {
                UserList.Add(user.Value.Name);
            }

            ShowUserList = UserList.Count > 0;
        }

        /// <summary>
        /// Copies the account, target and flags into a new OSCredential; ShowIpText becomes
        /// PassiveMode, and no password field is set.
        /// </summary>
        public OSCredential ExportToOSCredential()
        {
            return new OSCredential()
            {
                ComputerName = ComputerName,
                PassiveMode = ShowIpText,
                Account = UserAccount,
                AllowSaveCredential = IsAllowSaveCredential,
                OnlyAdminPermitted = OnlyAdminPermitted,
                OS = OS,
                ChangePwdMode = IsChangePwdMode
            };
        }
    }
}
