using System.Security.Cryptography;
using System.Text;
using solmetix.Log;

namespace solmetix.Utilities
{
    public class IRISUtil
    {
        const string ModuleName = "IRISUtil";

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

        /// <summary>
        /// The product keys of each version (stored passwords, CUUID, shortcut blobs). This build holds
        /// none of them: GetKey reports that and returns null, and the callers take their own error path
        /// (AesApiDecrypt/AesApiEncrypt give null, the stored value is not read).
        /// </summary>
        public class VerKey
        {
            public enum Ver
            {
                DEFAULT,
                UUID,
                SESSION,
            }

            public static byte[] GetKey(Ver ver, bool log = true)
            {
                if (log)
                    CLogger.LOG_WARN(ModuleName, "No key is available for {0}", ver);
                return null;
            }
        }

        /// <summary>
        /// DPAPI protection of a stored password, keyed by the version's key. Without the key (see
        /// VerKey) nothing is protected or unprotected: null, the callers' failure value.
        /// </summary>
        public static byte[] DpapiEncryptData(byte[] data, VerKey.Ver ver, int flag)
        {
            VerKey.GetKey(ver);
            return null;
        }

        public static byte[] DpapiDecryptData(byte[] data, VerKey.Ver ver, int flag)
        {
            VerKey.GetKey(ver);
            return null;
        }

        /// <summary>
        /// Encodes a credential for the cloud: (method, key index, encoded text). The encoding and its
        /// keys are not in this build: it reports that and returns empty values, so the request goes
        /// out without the credential and the backend refuses it.
        /// </summary>
        public static (string, int, string) EncodeCredential(int ver, string credential)
        {
            CLogger.LOG_WARN(ModuleName, "No credential encoding is available for version {0}", ver);
            return ("", 0, "");
        }
    }
}
