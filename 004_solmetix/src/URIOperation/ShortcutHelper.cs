/*
 * Creates desktop Internet shortcut (.url) files that reopen a session. DoCreateShortcutTokenLink
 * asks BackgroundTask.ServiceCreate for a token, then CreateSessionLink builds a target of the
 * form UrlProtocol?shortcut=<hex of AES-encrypted token and session type>, picks an icon index
 * inside IconFile, and writes the file through Shell32 at the path from ComposeLinkFile. The
 * caller sets UrlProtocol and BackgroundTask before creating links. URIInfoSTB.ParseInfo decrypts
 * this payload with the same session key, so the pair format and key version must stay in step
 * with that parser.
 */
using System;
using Microsoft.Win32;
using System.Text;
using solmetix.Utilities;
using System.Web;
using solmetix.Iris;
using System.Security;
using solmetix.Cloud;
using solmetix.definitions;
using solmetix.Flows;
using solmetix.Log;
using solmetix.Properties;

namespace solmetix.URIOperation
{
    public class ShortcutHelper : ILogSource
    {
        private const string MODULENAME = "ShortcutHelper";
        /// <summary>
        /// These numeric values are what gets passed to Shell32 as the icon index within IconFile,
        /// so renumbering a member changes which icon every shortcut of that kind shows.
        /// </summary>
        public enum IconIndexDefinition
        {
            RemoteWin = 1,
            RemoteMac = 2,
            RemoteLinux = 3,
            RemoteAndroid = 4,
            RemoteDevice = 5,
            FileWin = 6,
            FileMac = 7,
            FileLinux = 8,
            FileAndroid = 9,
            FileDevice = 10,
            CmptWin = 11,
            CmptMac = 12,
            CmptLinux = 13,
            CmptAndroid = 14,
            CmptDevice = 15,
            RemoteRdp = 16,
            FileRdp = 17,
            CmptRdp = 18,
            RemoteVnc = 19,
            FileVnc = 20,
            CmptVnc = 21,
            CmptSsh = 22,
            CmptPowerShell = 23
        };

        public ShortcutHelper()
        {
        }

        public string ModuleName { get => MODULENAME; }
        /// <summary>
        /// This is the prefix of every shortcut target; string.Format renders null as empty, which
        /// leaves a target that starts with "?shortcut=".
        /// </summary>
        public string UrlProtocol { get; set; }
        /// <summary>
        /// This is the source of the shortcut token; when it is null, DoCreateShortcutTokenLink
        /// only logs an error and writes no file.
        /// </summary>
        public DashboardTask BackgroundTask { get; set; }
        /// <summary>
        /// GetSessionIconInfo fills this once from Consts.PATH_INSTALL and SRProcess.SRCV3OOBEName
        /// and then reuses it for every later link.
        /// </summary>
        public string IconFile {get; private set; }

        /// <summary>
        /// Builds the .url path on the user's desktop from the display name and a localized label
        /// for the session type; File and SFTP share one label, and any type outside the switch
        /// logs an error and leaves the label empty, giving "name ().url".
        /// </summary>
        public static string ComposeLinkFile(string name, SessionTypeDefs sessionType)
        {
            string retStr = string.Empty;

            string desktoppath = string.Empty;
            desktoppath = Shell32.GetKnownFolder(Shell32.KnownFolder.UserDesktop);

            string sessiontype = string.Empty;
            switch (sessionType)
            {case SessionTypeDefs.Remote: sessiontype = Resources.IDS_COMMON_REMOTE_SESSION; break;
             case SessionTypeDefs.File: 
             case SessionTypeDefs.SFTP: sessiontype = Resources.IDS_TOOLBAR_FILE_TRANSFER; break;
             case SessionTypeDefs.Cmpt: sessiontype = Resources.IDS_CMPT_TOOLTIP; break;
             case SessionTypeDefs.Ssh: sessiontype = Resources.IDS_SSH_TOOLTIP; break;
             case SessionTypeDefs.CmptV2PowerShellX64: sessiontype = Resources.IDS_REMOTE_COMMAND_V2_POWER_SHELL; break;
             default:
                CLogger.LOG_ERR(MODULENAME, " Invalid session type for packing shortcut file name - {0}", (int)sessionType);
                break;
            }

            // A '/' or any other character not allowed in a file name is replaced with '_'
            // to keep the file on the desktop itself.
            string validname = string.Join("_", name.Split(System.IO.Path.GetInvalidFileNameChars()));

            // Example: name "Lab:PC/2" with Remote gives "<desktop>\Lab_PC_2 (<remote
            // label>).url"; two invalid characters in a row, such as ":/", become "__".
            retStr = string.Format("{0}\\{1} ({2}).url", desktoppath, validname, sessiontype);
            return retStr;
        }

        /// <summary>
        /// Does nothing and returns 0 when blockMode is false; when it is true, it returns
        /// DoCreateShortcutTokenLink's code, and the composed path left in strlink is not passed
        /// back to the caller.
        /// </summary>
        public int CreateShortcutTokenLink(string key, string name, uint devType, SessionTypeDefs sessionType, uint srsType, bool blockMode, bool useTempFolder, uint extraCmd)
        {
            int result = 0;
            string strlink = string.Empty;
            if (blockMode)
           {
                result = this.DoCreateShortcutTokenLink(key, name,devType, sessionType, srsType, useTempFolder, out strlink, extraCmd);
            }
            return result;
        }

        private int DoCreateShortcutTokenLink(string key, string name, uint devType, SessionTypeDefs sessionType, uint srsType, bool useTempFolder, out string linkFile, uint extraCmd)
        {
            int ret = 0;
            linkFile = "";

            CLogger.LOG_DEBUG(ModuleName, " Try to create shortcut token key [{0}] session({1}).", key, (int)sessionType);
            if (this.BackgroundTask == null)
            {
                CLogger.LOG_ERR(ModuleName, " Unable to get shortcut token due to no provider");
            }
            else
            {
                int statusCode = 0, resultCode = 0;
                ApiResultServiceCreate apiResult = null;
                // Blocks the calling thread until ServiceCreate completes; the lambda writes the
                // tuple into the outer locals, so they hold the reply once RunSync returns.
                AsyncHelper.RunSync(async () => 
                {
                    (statusCode, resultCode, apiResult) = await this.BackgroundTask.ServiceCreate(key);
                });

                // Success requires resultCode to be exactly 20200 together with a non-null result;
                // any other outcome leaves ret at 0 and only logs both codes.
                if (resultCode != 20200 || apiResult == null)
                    CLogger.LOG_ERR(ModuleName, " Failed to get shortcut token ({0})({1})", resultCode, statusCode);
                else
                {
                    CLogger.LOG_DEBUG(ModuleName, " Shortcut token API result ({0})({1})", resultCode, statusCode);
                    if (!useTempFolder)
                    {
                        // The link carries the token returned by the server, not the key that was
                        // passed in.
                        ret = CreateSessionLink(apiResult.Data.ServiceToken.Token, name, devType, sessionType, srsType, extraCmd);
                    }

                    CLogger.LOG_DEBUG(ModuleName, " Create shortcut link result ({0}) key:{1} session:{2}.", ret, key, (int)sessionType);

                    if (ret == 0)
                    {
                        // This path is recomputed from the same name and session type, so it
                        // equals the path CreateSessionLink just wrote.
                        linkFile = ComposeLinkFile(name, sessionType);
                    }
                }
            }
                
            return ret;
        }

        /// <summary>
        /// Returns -2400 for an empty key or name and otherwise the result of
        /// CreateInternetShortcut; if URL composition fails it yields an empty string, which
        /// CreateInternetShortcut also rejects with -2400.
        /// </summary>
        public int CreateSessionLink(string key, string name, uint devType, SessionTypeDefs sessionType, uint srsType, uint extCmd)
        {
            if (string.IsNullOrEmpty(key) || string.IsNullOrEmpty(name))
            {
                CLogger.LOG_ERR(ModuleName, " Failed to create session link due t\to invalid arguments.");
                return -2400;
            }

            string targetUrl = ComposeSessionUrl(key, sessionType, extCmd);
            string linkFile = ComposeLinkFile(name, sessionType);

            CLogger.LOG_DEBUG("*****", "targetUrl:{0},linkFile:{1}", targetUrl, linkFile);
            string iconFile = string.Empty;
            int iconIndex = 0;
            // The icon position comes back through the out argument, while the return value is the
            // icon file path.
            iconFile = this.GetSessionIconInfo(devType, sessionType, srsType, extCmd ,out iconIndex);
            CLogger.LOG_DEBUG("*****", "icon:{0},{1},{2},{3},{4}", devType, sessionType, srsType, extCmd, iconIndex);
           return CreateInternetShortcut(targetUrl, linkFile, "", iconFile, iconIndex);
        }

        private string ComposeSessionUrl(string key, SessionTypeDefs sessionType, uint extraCmd)
        {
            if (string.IsNullOrEmpty(key))
            {
                CLogger.LOG_ERR(ModuleName, " Invalid key info to compose URL.");
                return "";
            }

            string strParam = ComposeSessionConnectionInfo(key, sessionType, extraCmd);
            if (string.IsNullOrEmpty(strParam))
            {
                CLogger.LOG_ERR(ModuleName, " Invalid session info for compose.");
                return "";
            }

            CLogger.LOG_DEBUG("*****", "sParam:{0}", strParam.Length);

            // Yields "<UrlProtocol>?shortcut=<hex payload>", where the payload is the encrypted
            // pair string from ComposeSessionConnectionInfo.
            return string.Format("{0}?{1}={2}", UrlProtocol, UriDefs.URI_PARAM_SHORTCUT, strParam);
        }

        private string ComposeSessionConnectionInfo(string key, SessionTypeDefs sessionType, uint extraCmd)
        {
            if (string.IsNullOrEmpty(key))
            {
                CLogger.LOG_ERR(ModuleName, " Invalid key info to compose info.");
                return "";
            }

            // The token is URL-encoded so that an '&' or '=' inside it cannot break the pair when
            // URIInfoSTB.ParseInfo splits the decrypted text on those characters and URL-decodes
            // the value.
            string strParam = string.Format("{0}={1}", UriDefs.URI_PARAM_TOKEN, HttpUtility.UrlEncode(key));
            // Plaintext example for SessionTypeDefs.File: "token=<encoded
            // token>&sessiontype=file".
            strParam += string.Format("&{0}={1}", UriDefs.URI_PARAM_SESSION_TYPE, ConvertSessionType(sessionType));

            string retval = string.Empty;
            // The UTF-8 bytes are AES-encrypted with the SESSION key version and written as hex;
            // URIInfoSTB.ParseInfo reverses these steps with the same GetKey call, so changing one
            // side breaks parsing of links made by the other.
            retval = StringOperation.ToHexString(AesApiCrypto.AesApiEncrypt(Encoding.UTF8.GetBytes(strParam),
                                                                    IRISUtil.VerKey.GetKey(IRISUtil.VerKey.Ver.SESSION, false)));

            return retval;
        }

        /// <summary>
        /// Returns -2400 when the target or the path is empty and 0 otherwise; CreateSessionLink
        /// passes an empty description.
        /// </summary>
        public int CreateInternetShortcut(string targetUrl, string linkFile, 
                            string description, string iconFile, int iconIndex)
        {
            if (string.IsNullOrEmpty(targetUrl) || string.IsNullOrEmpty(linkFile))
            {
                CLogger.LOG_ERR(ModuleName, " Failed to create due to invalid args.");
                return -2400;
            }

            Shell32.CreateInternetShortcut(linkFile, targetUrl, description, iconFile, iconIndex);

            return 0;
        }

        /// <summary>
        /// Within Remote, File and Cmpt, srsType is checked before devType: 4 and 5 select the Rdp
        /// and Vnc icons, and 7 selects CmptSsh for Remote and Cmpt only, while File falls through
        /// to devType. Other srsType values map by device type, with the Device icon for unlisted
        /// ones. Ssh and SFTP share CmptSsh, and an unknown session type logs an error and leaves
        /// iconIndex at -1.
        /// </summary>
        private string GetSessionIconInfo(uint devType, SessionTypeDefs sessionType, uint srsType, uint extraCmd, out int iconIndex)
        {
            if (string.IsNullOrEmpty(this.IconFile))
            {
                // The path is built only once, and later calls return the cached value.
                this.IconFile = Consts.PATH_INSTALL + "\\" + SRProcess.SRCV3OOBEName + ".exe";
            }

            iconIndex = -1;
            switch (sessionType)
            { 
                case SessionTypeDefs.Remote:
                    if (srsType == 4)
                    {
                        iconIndex = (int)IconIndexDefinition.RemoteRdp;
                    }
                    else if (srsType == 5)
                    {
                        iconIndex = (int)IconIndexDefinition.RemoteVnc;
                    }
                    else if (srsType == 7)
                    {
                        iconIndex = (int)IconIndexDefinition.CmptSsh;
                    }
                    else
                    {
                        switch (devType)
                        {
                            case (uint)SrvMgr.DevType.Win: iconIndex = (int)IconIndexDefinition.RemoteWin; break;
                            case (uint)SrvMgr.DevType.Android: iconIndex = (int)IconIndexDefinition.RemoteAndroid; break;
                            case (uint)SrvMgr.DevType.Mac: iconIndex = (int)IconIndexDefinition.RemoteMac; break;
                            case (uint)SrvMgr.DevType.Linux: iconIndex = (int)IconIndexDefinition.RemoteLinux; break;
                            default: iconIndex = (int)IconIndexDefinition.RemoteDevice; break;
                        }
                    }
                    break;
                case SessionTypeDefs.File:
                    if (srsType == 4)
                    {
                        iconIndex = (int)IconIndexDefinition.FileRdp;
                    }
                    else if (srsType == 5)
                    {
                        iconIndex = (int)IconIndexDefinition.FileVnc;
                    }
                    else
                    {
                        switch (devType)
                        {
                            case (uint)SrvMgr.DevType.Win: iconIndex = (int)IconIndexDefinition.FileWin; break;
                            case (uint)SrvMgr.DevType.Android: iconIndex = (int)IconIndexDefinition.FileAndroid; break;
                            case (uint)SrvMgr.DevType.Mac: iconIndex = (int)IconIndexDefinition.FileMac; break;
                            case (uint)SrvMgr.DevType.Linux: iconIndex = (int)IconIndexDefinition.FileLinux; break;
                            default: iconIndex = (int)IconIndexDefinition.FileDevice; break;
                        }
                    }
                    break;
                case SessionTypeDefs.Cmpt:
                    if (srsType == 4)
                    {
                        iconIndex = (int)IconIndexDefinition.CmptRdp;
                    }
                    else if (srsType == 5)
                    {
                        iconIndex = (int)IconIndexDefinition.CmptVnc;
                    }
                    else if (srsType == 7)
                    {
                        iconIndex = (int)IconIndexDefinition.CmptSsh;
                    }
                    else
                    {
                        switch (devType)
                        {
                            case (uint)SrvMgr.DevType.Win: iconIndex = (int)IconIndexDefinition.CmptWin; break;
                            case (uint)SrvMgr.DevType.Android: iconIndex = (int)IconIndexDefinition.CmptAndroid; break;
                            case (uint)SrvMgr.DevType.Mac: iconIndex = (int)IconIndexDefinition.CmptMac; break;
                            case (uint)SrvMgr.DevType.Linux: iconIndex = (int)IconIndexDefinition.CmptLinux; break;
                            default: iconIndex = (int)IconIndexDefinition.CmptDevice; break;
                        }
                    }
                    break;
                case SessionTypeDefs.Ssh:
                case SessionTypeDefs.SFTP:
                    iconIndex = (int)IconIndexDefinition.CmptSsh;
                    break;
                case SessionTypeDefs.CmptV2PowerShellX64:
                    iconIndex = (int)IconIndexDefinition.CmptPowerShell;
                    break;
                default:
                    CLogger.LOG_ERR(ModuleName, " Invalid session type for getting icon index - {0}", (int)sessionType);
                    break;
            }

            return this.IconFile;
        }

        /// <summary>
        /// Maps the enum to the sessiontype text placed in the payload; Remote and every unlisted
        /// type, such as Diagnostic, fall back to "remote", so a shortcut never carries "diag" even
        /// though URIInfoSTB.GetSessionType accepts it.
        /// </summary>
        private string ConvertSessionType(SessionTypeDefs sessionType)
        {
            string strSessionType = UriDefs.URI_PARAM_SESSION_TYPE_VAL_REMOTE;
            switch (sessionType)
            {
                case SessionTypeDefs.Chat: strSessionType = UriDefs.URI_PARAM_SESSION_TYPE_VAL_CHAT; break;
                case SessionTypeDefs.Cmpt: strSessionType = UriDefs.URI_PARAM_SESSION_TYPE_VAL_CMPT; break;
                case SessionTypeDefs.File: strSessionType = UriDefs.URI_PARAM_SESSION_TYPE_VAL_FILE; break;
                case SessionTypeDefs.Ssh: strSessionType = UriDefs.URI_PARAM_SESSION_TYPE_VAL_SSH; break;
                case SessionTypeDefs.CmptV2PowerShellX64: strSessionType = UriDefs.URI_PARAM_SESSION_TYPE_VAL_CMPT_POWERSHELL; break;
                case SessionTypeDefs.SFTP: strSessionType = UriDefs.URI_PARAM_SESSION_TYPE_VAL_SFTP; break;
            }

            return strSessionType;
        }
    }
}
