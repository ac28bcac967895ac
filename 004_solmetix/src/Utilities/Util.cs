using System;

namespace solmetix.Utilities
{
    public class Util
    {
        /// <summary>
        /// Drops the last levels parts of a backslash path, so "C:\a\b\c.exe" with 1 gives "C:\a\b".
        /// A path with fewer separators is left as it is.
        /// </summary>
        public static void TrimPath(ref string path, int levels = 1)
        {
            if (string.IsNullOrEmpty(path))
                return;

            for (int i = 0; i < levels; i++)
            {
                int pos = path.LastIndexOf('\\');
                if (pos < 0)
                    return;
                path = path.Substring(0, pos);
            }
        }

        /// <summary>
        /// The member of TEnum with that number, or defaultValue when there is none.
        /// </summary>
        public static TEnum ToEnum<TEnum>(int value, TEnum defaultValue) where TEnum : struct, Enum
        {
            if (Enum.IsDefined(typeof(TEnum), value))
                return (TEnum)Enum.ToObject(typeof(TEnum), value);
            return defaultValue;
        }
    

        /// <summary>
        /// A byte count as text in the largest unit that keeps it at 1 or more ("1.5 MB", "512 B").
        /// </summary>
        public static string FileSizeToStr(long size)
        {
            string[] units = { "B", "KB", "MB", "GB", "TB" };
            double value = size;
            int unit = 0;
            while (value >= 1024 && unit < units.Length - 1)
            {
                value /= 1024;
                unit++;
            }
            return unit == 0 ? $"{size} {units[0]}" : $"{value:0.#} {units[unit]}";
        }

        private static readonly Random _random = new Random();

        /// <summary>
        /// length random letters and digits, lower case if asked (e.g. a suffix that keeps two ids apart).
        /// </summary>
        public static string RandomString(int length, bool lowerCase)
        {
            const string chars = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789";
            var sb = new System.Text.StringBuilder(length);
            lock (_random)
            {
                for (int i = 0; i < length; i++)
                    sb.Append(chars[_random.Next(chars.Length)]);
            }
            return lowerCase ? sb.ToString().ToLowerInvariant() : sb.ToString();
        }

        /// <summary>
        /// Keeps the newest maxNumber sub-folders of folder and deletes the others.
        /// </summary>
        public static void LimitFolderNum(string folder, int maxNumber)
        {
            try
            {
                if (!System.IO.Directory.Exists(folder))
                    return;
                var dirs = new System.IO.DirectoryInfo(folder).GetDirectories();
                System.Array.Sort(dirs, (a, b) => b.LastWriteTimeUtc.CompareTo(a.LastWriteTimeUtc));
                for (int i = maxNumber; i < dirs.Length; i++)
                    dirs[i].Delete(true);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Deletes the oldest files of folder until the rest take maxSize bytes or less.
        /// </summary>
        public static void LimitFolderSize(string folder, long maxSize)
        {
            try
            {
                if (!System.IO.Directory.Exists(folder))
                    return;
                var files = new System.IO.DirectoryInfo(folder).GetFiles();
                System.Array.Sort(files, (a, b) => a.LastWriteTimeUtc.CompareTo(b.LastWriteTimeUtc));
                long total = 0;
                foreach (var f in files)
                    total += f.Length;
                foreach (var f in files)
                {
                    if (total <= maxSize)
                        break;
                    total -= f.Length;
                    f.Delete();
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
