using System.Collections.Generic;
using solmetix.Iris;

namespace solmetix.Sessions
{
    /// <summary>
    /// Sign-in details for the remote computer, plus error and password-change state shown back to
    /// the user.
    /// </summary>
    public class OSCredential
    {
        public string ComputerName { get; set; } = string.Empty;
        public string Account { get; set; } = string.Empty;
        public string Password { get; set; } = string.Empty;
        public string Domain { get; set; } = string.Empty;
        public string IP { get; set; } = string.Empty;
        public int Port { get; set; } = 0;
        public bool PassiveMode { get; set; }
        public bool SaveCredential { get; set; }
        public bool AllowSaveCredential { get; set; } = true;
        public solmetix.Iris.SessionTypeDefs SessionType { get; set; }
        public bool OnlyAdminPermitted { get; set; } = false;
        public List<string> DomainList { get; set; } = new List<string>();
        public DEV_TYPE OS { get; set; } = DEV_TYPE.DEV_TYPE_WINDOWS;
        public string ErrorMsg { get; set; } = string.Empty;
        public string NewPassword { get; set; } = string.Empty;
        public List<SSHDef.Credential> CredentialList { get; set; } = new List<SSHDef.Credential>();
        /// <summary>
        /// True whenever ErrorType is non-zero, so setting ErrorType back to 0 clears the error.
        /// </summary>
        public bool ShowErr
        {
            get
            {
                return ErrorType != 0;
            }
        }
        public int ErrorType { get; set; } = 0;
        public IRIS.REMOTE_AUTH_ACK_JSON_ERROR ErrorReson { get; set; }
        public bool ChangePwdMode { get; set; } = false;
        /// <summary>
        /// Index into CredentialList; it starts at 0 even while the list is empty, so check the
        /// count before indexing.
        /// </summary>
        public int SelectedCredentialIndex { get; set; } = 0;
    }

}
