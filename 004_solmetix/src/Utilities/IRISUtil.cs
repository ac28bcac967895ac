using System.Security.Cryptography;
using System.Text;

namespace solmetix.Utilities
{
    public class IRISUtil
    {
        /// <summary>
        /// SHA1 of the UTF-8 text, e.g. of a streamer password that is sent in its place.
        /// </summary>
        public static byte[] ComputeHash(string text)
        {
            using (SHA1 sha1 = SHA1.Create())
            {
                return sha1.ComputeHash(Encoding.UTF8.GetBytes(text ?? ""));
            }
        }
    }
}
