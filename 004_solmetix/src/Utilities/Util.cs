using System;

namespace solmetix.Utilities
{
    public class Util
    {
        /// <summary>
        /// Drops the last levels parts of a backslash path, so "C:\a\b\c.exe" with 1 gives "C:\a\b".
        /// A path with fewer separators is left as it is.
        /// </summary>
        public static void TrimPath(ref string path, int levels)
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
}
}
