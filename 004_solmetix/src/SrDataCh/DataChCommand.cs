/*
 * Wraps a JSON object that the base class builds from text and exposes typed properties that read
 * and write fixed keys in it. The integer constants are the values those properties carry: reboot
 * modes, privilege levels, auto-login states and result codes for each command. The string fields
 * are the values the Command key holds. Getters chain null-conditional lookups, so a missing node
 * or key reads as null. Setters write straight to the inherited `_jsonNode`, which must therefore
 * already exist.
 */
using System;
using System.Text.Json;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.SrDataCh
{
    // Data Channel Common Defs.
    public class DataChCommand : JsonInfoExt
    {
        /// <summary>
        /// Reboot modes: 0 asks for a normal restart and 1 for safe mode.
        /// </summary>
        public const int DATACH_CMMD_REBOOT_NORMAL = 0;
        public const int DATACH_CMMD_REBOOT_SAFEMODE = 1;

        public const int DATACH_CMMD_SOS_PRIVILEGE_NORMAL = 0;
        public const int DATACH_CMMD_SOS_PRIVILEGE_SYSTEM = 1;

        /// <summary>
        /// Auto-login states run from 0, not supported, up to 3, set by SRS. They are the values
        /// SosAutoLoginState is expected to carry.
        /// </summary>
        public const int DATACH_CMMD_SOS_AUTOLOGIN_NOT_SUPPORT = 0;
        public const int DATACH_CMMD_SOS_AUTOLOGIN_SUPPORTED = 1;
        public const int DATACH_CMMD_SOS_AUTOLOGIN_SUPPORTED_SET = 2;
        public const int DATACH_CMMD_SOS_AUTOLOGIN_SUPPORTED_SET_BY_SRS = 3;
       
        /// <summary>
        /// The OSC result codes share numbers with the reboot, elevate and switch-user sets: 1 is
        /// auth failure, 2 is not admin, and 6 and 7 are the display-name and null-password
        /// refusals. This set defines nothing for 3 to 5.
        /// </summary>
        public const int DATACH_CMMD_NO_ERROR = 0;
        public const int DATACH_CMMD_OSC_AUTH_FAIL = 1;
        public const int DATACH_CMMD_OSC_NOT_ADMIN = 2;
        public const int DATACH_CMMD_OSC_NOT_ALLOW_DISPLAYNAME = 6;
        public const int DATACH_CMMD_OSC_NOT_ALLOW_NULLPASSWORD = 7;

        public const int DATACH_CMMD_REBOOT_NO_ERROR = 0;
        public const int DATACH_CMMD_REBOOT_AUTH_FAIL = 1;
        public const int DATACH_CMMD_REBOOT_NOT_ADMIN = 2;
        public const int DATACH_CMMD_REBOOT_INST_OTHER_ERR = 3;
        public const int DATACH_CMMD_REBOOT_IN_TERMINAL_SESSION = 4;
        public const int DATACH_CMMD_REBOOT_IN_PRELOGIN = 5;
        public const int DATACH_CMMD_REBOOT_NOT_ALLOW_DISPLAYNAME = 6;
        public const int DATACH_CMMD_REBOOT_NOT_ALLOW_NULLPASSWORD = 7;
        
        public const int DATACH_CMMD_ELEVATE_NO_ERROR = 0;
        public const int DATACH_CMMD_ELEVATE_AUTH_FAIL = 1;
        public const int DATACH_CMMD_ELEVATE_NOT_ADMIN = 2;
        public const int DATACH_CMMD_ELEVATE_INST_OTHER_ERR = 3;
        public const int DATACH_CMMD_ELEVATE_IN_TERMINAL_SESSION = 4;
        public const int DATACH_CMMD_ELEVATE_IN_PRELOGIN = 5;
        public const int DATACH_CMMD_ELEVATE_NOT_ALLOW_DISPLAYNAME = 6;
        public const int DATACH_CMMD_ELEVATE_NOT_ALLOW_NULLPASSWORD = 7;     
        /// <summary>
        /// Only the elevate and switch-user sets define 8, as a plain failure.
        /// </summary>
        public const int DATACH_CMMD_ELEVATE_FAIL = 8;

        /// <summary>
        /// The P2P codes give 1 to 3 different meanings from the sets above. A Code value can only
        /// be read once the command it answers is known.
        /// </summary>
        public const int DATACH_CMMD_P2P_NO_ERROR = 0;
        public const int DATACH_CMMD_P2P_CONNECT_TIMEOUT = 1;
        public const int DATACH_CMMD_P2P_NOT_SUPPORT = 2;
        public const int DATACH_CMMD_P2P_INVALID_PARAM = 3;

        public const int DATACH_CMMD_SWITCH_USER_NO_ERROR = 0;
        public const int DATACH_CMMD_SWITCH_USER_AUTH_FAIL = 1;
        public const int DATACH_CMMD_SWITCH_USER_NOT_ADMIN = 2;
        public const int DATACH_CMMD_SWITCH_USER_INST_OTHER_ERR = 3;
        public const int DATACH_CMMD_SWITCH_USER_IN_TERMINAL_SESSION = 4;
        public const int DATACH_CMMD_SWITCH_USER_IN_PRELOGIN = 5;
        public const int DATACH_CMMD_SWITCH_USER_NOT_ALLOW_DISPLAYNAME = 6;
        public const int DATACH_CMMD_SWITCH_USER_NOT_ALLOW_NULLPASSWORD = 7;
        public const int DATACH_CMMD_SWITCH_USER_FAIL = 8;

        #region Command String Commands
        /// <summary>
        /// These are static fields rather than const, so they cannot appear as switch case labels.
        /// </summary>
        public static string DATACH_CMMD_REBOOT = "reboot";
        public static string DATACH_CMMD_SOS_UPDATE_PRIVILEGE = "updatePrivilege";
        public static string DATACH_CMMD_SOS_ELEVATE_PRIVILEGE = "elevatePrivilege";
        public static string DATACH_CMMD_SOS_UPDATE_AUTOLOGIN = "updateAutoLogin";
        public static string DATACH_CMMD_SOS_SWITCH_USER = "switchUser";
        public static string DATACH_CMMD_RDP_DISCONNECT = "RDPDisconnect";
        #endregion

        /// <summary>
        /// Any parsing of jstr happens in the base constructor. This class adds only typed access.
        /// </summary>
        public DataChCommand(string jstr) : base(jstr) 
        {

        }

        /// <summary>
        /// These are the exact key names in the JSON text. Each property below reads and writes one
        /// of them.
        /// </summary>
        public class JsonDef
        {
            public const string Command = "command";
            public const string Code = "code";
            public const string Message = "message";
            public const string SosPrivilegeState = "sosPrivilegeState";
            public const string SosAutoLoginState = "sosAutoLoginState";
            public const string SosSwitchUserState = "sosSwitchUserState";
            /// <summary>
            /// This key uses snake_case, unlike the camelCase keys around it. It must be matched as
            /// written.
            /// </summary>
            public const string AutoLoginAccount = "autologin_account";
            public const string Type = "type";
            public const string AskUserForCredentials = "askUserForCredentials";
            public const string AutoLogin = "autoLogin";
            public const string OSAccount = "osAcct";
            public const string OSDomain = "osDomain";
            public const string OSPassword = "osPwd";

        }

        public string Command
        {
            get { return _jsonNode?[JsonDef.Command]?.GetValue<string>(); }
            set { _jsonNode[JsonDef.Command] = value; }
        }

        /// <summary>
        /// GetValue&lt;int&gt; expects a JSON number, so "code":"3" makes it throw instead of
        /// returning null. For example, {"code":3} reads 3, and an absent key reads null. Assigning
        /// null stores a JSON null, which also reads back as null.
        /// </summary>
        public int? Code
        {
            get { return _jsonNode?[JsonDef.Code]?.GetValue<int>(); }
            set { _jsonNode[JsonDef.Code] = value; }
        }

        public string Message
        {
            get { return _jsonNode?[JsonDef.Message]?.GetValue<string>(); }
            set { _jsonNode[JsonDef.Message] = value; }
        }

        /// <summary>
        /// This property carries one of the privilege values, 0 for normal or 1 for system.
        /// </summary>
        public int? SosPrivilegeState
        {
            get { return _jsonNode?[JsonDef.SosPrivilegeState]?.GetValue<int>(); }
            set { _jsonNode[JsonDef.SosPrivilegeState] = value; }
        }

        public int? SosAutoLoginState
        {
            get { return _jsonNode?[JsonDef.SosAutoLoginState]?.GetValue<int>(); }
            set { _jsonNode[JsonDef.SosAutoLoginState] = value; }
        }

        /// <summary>
        /// The setter works like the others and creates the key if it is absent.
        /// </summary>
        public int? SosSwitchUserState
        {
            get { return _jsonNode?[JsonDef.SosSwitchUserState]?.GetValue<int>(); }
            set { _jsonNode[JsonDef.SosSwitchUserState] = value; }
        }

        public string AutoLoginAccount
        {
            get { return _jsonNode?[JsonDef.AutoLoginAccount]?.GetValue<string>(); }
            set { _jsonNode[JsonDef.AutoLoginAccount] = value; }
        }
    }
}
