using System;
using System.Runtime.InteropServices;

namespace solmetix.Utilities
{
    /// <summary>
    /// shell32 declarations for reading file and folder icons.
    /// </summary>
    public class Shell32
    {
        public const int MAX_PATH = 260;
        public const int NAMESIZE = 80;

        public const uint SHGFI_ICON = 0x000000100;
        public const uint SHGFI_LINKOVERLAY = 0x000008000;
        public const uint SHGFI_LARGEICON = 0x000000000;
        public const uint SHGFI_SMALLICON = 0x000000001;
        public const uint SHGFI_OPENICON = 0x000000002;
        public const uint SHGFI_USEFILEATTRIBUTES = 0x000000010;

        public const uint FILE_ATTRIBUTE_DIRECTORY = 0x00000010;

        /// <summary>
        /// SHGetFileInfo flags, for callers that name them by group.
        /// </summary>
        public static class SHGFI
        {
            public const uint SHGFI_DISPLAYNAME = 0x000000200;
            public const uint SHGFI_TYPENAME = 0x000000400;
            public const uint SHGFI_ATTRIBUTES = 0x000000800;
            public const uint SHGFI_USEFILEATTRIBUTES = 0x000000010;
        }

        /// <summary>
        /// SHFileOperation functions.
        /// </summary>
        public enum FileFunc : uint
        {
            FO_MOVE = 0x0001,
            FO_COPY = 0x0002,
            FO_DELETE = 0x0003,
            FO_RENAME = 0x0004,
        }

        /// <summary>
        /// pFrom and pTo are lists of paths, each ended by a null and the list by another.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct SHFILEOPSTRUCT
        {
            public IntPtr hwnd;
            public uint wFunc;
            public string pFrom;
            public string pTo;
            public ushort fFlags;
            public bool fAnyOperationsAborted;
            public IntPtr hNameMappings;
            public string lpszProgressTitle;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        public struct SHFILEINFO
        {
            public IntPtr hIcon;
            public int iIcon;
            public uint dwAttributes;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = MAX_PATH)]
            public string szDisplayName;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = NAMESIZE)]
            public string szTypeName;
        }

        [DllImport("shell32.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr SHGetFileInfo(string pszPath, uint dwFileAttributes, ref SHFILEINFO psfi, uint cbFileInfo, uint uFlags);

        [DllImport("shell32.dll", CharSet = CharSet.Unicode)]
        public static extern int SHFileOperation(ref SHFILEOPSTRUCT lpFileOp);

        /// <summary>
        /// 0 when a and b name the same path (backslash and slash alike, trailing separators
        /// ignored), -1 when they do not.
        /// </summary>
        public static int ComparePath(string a, string b, bool ignoreCase)
        {
            string pa = (a ?? "").Replace('/', '\\').TrimEnd('\\');
            string pb = (b ?? "").Replace('/', '\\').TrimEnd('\\');
            return string.Equals(pa, pb, ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal) ? 0 : -1;
        }

        public enum KnownFolder
        {
            UserDesktop,
            Documents,
            LocalAppData,
        }

        public static string GetKnownFolder(KnownFolder folder)
        {
            switch (folder)
            {
                case KnownFolder.UserDesktop: return Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory);
                case KnownFolder.Documents: return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
                default: return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            }
        }

        /// <summary>
        /// Writes an Internet shortcut (.url) to linkFile that opens targetUrl with that icon.
        /// </summary>
        public static bool CreateInternetShortcut(string linkFile, string targetUrl, string description, string iconFile, int iconIndex)
        {
            try
            {
                var sb = new System.Text.StringBuilder();
                sb.AppendLine("[InternetShortcut]");
                sb.AppendLine("URL=" + targetUrl);
                if (!string.IsNullOrEmpty(iconFile))
                {
                    sb.AppendLine("IconFile=" + iconFile);
                    sb.AppendLine("IconIndex=" + iconIndex);
                }
                if (!string.IsNullOrEmpty(description))
                    sb.AppendLine("Comment=" + description);
                System.IO.File.WriteAllText(linkFile, sb.ToString());
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
