using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;

namespace solmetix.Utilities
{
    public class StringOperation
    {
        /// <summary>
        /// Two uppercase hex digits per byte, e.g. { 0x0A, 0xFF } gives "0AFF".
        /// </summary>
        public static string ToHexString(byte[] data)
        {
            if (data == null)
                return string.Empty;

            StringBuilder sb = new StringBuilder(data.Length * 2);
            foreach (byte b in data)
                sb.AppendFormat("{0:X2}", b);
            return sb.ToString();
        }

        /// <summary>
        /// Hex text to bytes, the inverse of ToHexString ("0AFF" gives { 0x0A, 0xFF }); null for
        /// text of odd length or with a non-hex character.
        /// </summary>
        public static byte[] ToHexBytes(string hex)
        {
            if (hex == null || hex.Length % 2 != 0)
                return null;

            byte[] data = new byte[hex.Length / 2];
            for (int i = 0; i < data.Length; i++)
            {
                if (!byte.TryParse(hex.Substring(i * 2, 2), System.Globalization.NumberStyles.HexNumber, null, out data[i]))
                    return null;
            }
            return data;
        }

        /// <summary>
        /// True for a non-empty text of the digits 0-9 only.
        /// </summary>
        public static bool AllDigits(string text)
        {
            if (string.IsNullOrEmpty(text))
                return false;

            foreach (char c in text)
            {
                if (c < '0' || c > '9')
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Escapes a mailto subject or body: spaces become %20 rather than '+', and line breaks
        /// %0D%0A, as mail clients expect.
        /// </summary>
        public static string SimpleMailToUrlEncode(string text)
        {
            if (string.IsNullOrEmpty(text))
                return string.Empty;

            return Uri.EscapeDataString(text.Replace("\r\n", "\n").Replace("\n", "\r\n"));
        }

        /// <summary>
        /// The IPv4 address a host name resolves to (an address is kept as it is); the name itself
        /// when it does not resolve.
        /// </summary>
        public static string ParseFQDNToIPAddress(string host)
        {
            if (string.IsNullOrEmpty(host) || IPAddress.TryParse(host, out _))
                return host;
            try
            {
                foreach (IPAddress address in Dns.GetHostAddresses(host))
                {
                    if (address.AddressFamily == AddressFamily.InterNetwork)
                        return address.ToString();
                }
            }
            catch (SocketException)
            {
            }
            return host;
        }

        /// <summary>
        /// Packs "a.b.c.d" into one number, a byte a part: "3.5.0.2" gives 0x03050002. False when
        /// a part is missing or not a number from 0 to 255.
        /// </summary>
        public static bool ParseVersionString(string text, out uint version)
        {
            version = 0;
            string[] parts = (text ?? "").Split('.');
            if (parts.Length != 4)
                return false;
            foreach (string part in parts)
            {
                if (!byte.TryParse(part, out byte b))
                    return false;
                version = (version << 8) | b;
            }
            return true;
        }

        /// <summary>
        /// Replaces every match of the regular expression pattern.
        /// </summary>
        public static string ReplacePattern(string text, string pattern, string replacement)
        {
            if (text == null)
                return null;
            return Regex.Replace(text, pattern, replacement);
        }
    

        /// <summary>
        /// True when the pattern matches anywhere in the text.
        /// </summary>
        public static bool IsMatchPattern(string text, string pattern)
        {
            return text != null && System.Text.RegularExpressions.Regex.IsMatch(text, pattern);
        }

        /// <summary>
        /// The digits of the text in order ("123-456 789" gives "123456789").
        /// </summary>
        public static string ExtractNumbers(string text)
        {
            return text == null ? string.Empty : new string(System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Where(text, char.IsDigit)));
        }

        /// <summary>
        /// True when a font family of that name is installed.
        /// </summary>
        public static bool FontExists(string fontName)
        {
            using (var fonts = new System.Drawing.Text.InstalledFontCollection())
            {
                return System.Linq.Enumerable.Any(fonts.Families, f => string.Equals(f.Name, fontName, StringComparison.OrdinalIgnoreCase));
            }
        }

        /// <summary>
        /// The first letters of up to count words of a name ("john.doe@x" gives "J" for 1 and "JD"
        /// for 2); words are split at spaces, '.', '_', '-' and '@'.
        /// </summary>
        public static string GetNameInitials(string name, bool upperCase, int count)
        {
            if (string.IsNullOrEmpty(name))
                return string.Empty;
            var sb = new StringBuilder();
            foreach (string word in name.Split(new[] { ' ', '.', '_', '-', '@' }, StringSplitOptions.RemoveEmptyEntries))
            {
                if (sb.Length >= count)
                    break;
                sb.Append(word[0]);
            }
            return upperCase ? sb.ToString().ToUpperInvariant() : sb.ToString();
        }

        /// <summary>
        /// "name=value" with the value of that public property of obj, the form in which a property
        /// change travels between the modules.
        /// </summary>
        public static string MakePropValueString(string propName, object obj)
        {
            var prop = obj?.GetType().GetProperty(propName);
            object value = prop?.GetIndexParameters().Length == 0 ? prop.GetValue(obj) : null;
            return $"{propName}={value}";
        }
    }
}

namespace solmetix.Utilities
{
    /// <summary>
    /// The hex conversions of StringOperation in extension form.
    /// </summary>
    public static class HexExtensions
    {
        public static byte[] ToHexBytes(this string hex) => StringOperation.ToHexBytes(hex);
        public static byte[] ToHexArray(this string hex) => StringOperation.ToHexBytes(hex);
        public static string ToHexString(this byte[] data) => StringOperation.ToHexString(data);
    }
}
