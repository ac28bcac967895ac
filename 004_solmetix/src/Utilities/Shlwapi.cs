/*
 * Declares the shell association query from Shlwapi with its flag and string-kind enums. Callers
 * use it to ask for the command, executable, application name or other data registered for an
 * extension, protocol or program id. pszOut receives the text, and pcchOut carries its capacity in
 * and the needed length out. The return value is an HRESULT, zero on success.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace solmetix.Utilities
{
    public class Shlwapi
    {
        /// <summary>
        /// Init_ByExeName and Open_ByExeName share 0x2, so both names set the same bit.
        /// </summary>
        [System.Flags]
        public enum AssocF : uint
        {
            None = 0x00000000,
            Init_NoRemapCLSID = 0x00000001,
            Init_ByExeName = 0x00000002,
            Open_ByExeName = 0x00000002,
            Init_DefaultToStar = 0x00000004,
            Init_DefaultToFolder = 0x00000008,
            NoUserSettings = 0x00000010,
            NoTruncate = 0x00000020,
            Verify = 0x00000040,
            RemapRunDll = 0x00000080,
            NoFixUps = 0x00000100,
            IgnoreBaseClass = 0x00000200,
            Init_IgnoreUnknown = 0x00000400,
            Init_FixedProgId = 0x00000800,
            IsProtocol = 0x00001000,
            InitForFile = 0x00002000,
        }

        public enum AssocStr
        {
            /// <summary>
            /// Values start at 1 and rise by one in declaration order to match the native
            /// numbering; inserting or reordering members would shift every later value.
            /// </summary>
            Command = 1,
            Executable,
            FriendlyDocName,
            FriendlyAppName,
            NoOpen,
            ShellNewValue,
            DDECommand,
            DDEIfExec,
            DDEApplication,
            DDETopic,
            InfoTip,
            QuickTip,
            TileInfo,
            ContentType,
            DefaultIcon,
            ShellExtension,
            DropTarget,
            DelegateExecute,
            SupportedUriProtocols,
            ProgID,
            AppID,
            AppPublisher,
            AppIconReference,
            Max
        }

        /// <summary>
        /// Shlwapi AssocQueryString
        /// </summary>
        [DllImport("Shlwapi.dll", SetLastError = true, CharSet = CharSet.Auto)]
        public static extern uint AssocQueryString(AssocF flags, AssocStr str, string pszAssoc, string pszExtra, [Out] StringBuilder pszOut, ref uint pcchOut);
    }
}
