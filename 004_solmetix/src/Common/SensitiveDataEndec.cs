/*
 * Protects sensitive data with an RSA key pair whose private key is locked by a passphrase derived
 * from a data type and a UUID. GenerateKeyPair and DecryptWithPrvKey rebuild that passphrase the
 * same way, hex-encode it and hand it to the native RSA wrapper. Decrypting therefore only works
 * with the same type and UUID that produced the key pair. Base64DecryptWithPrvKey puts Base64
 * decoding in front, and separate helpers decrypt AES-256-ECB input and encrypt with a public key.
 * Failures come back as false or null, except the AES key-length case noted below.
 */
using System;
using System.Text;
using solmetix.JalbeLio;
using solmetix.Log;
using solmetix.Utilities;

namespace common
{
    public class SensitiveDataEndec
    {
        public const string ModuleName = "SensitiveDataEndec";
        public const int SHA256_DIGEST_LENGTH = 32;

        public enum SensitiveDataType
        {
            Credential = 0x1688,
        }

        /// <summary>
        /// Builds a 32-byte value from a 20-byte SHA-1 digest: bytes 0-19 are the digest and bytes
        /// 20-31 repeat its first 12 bytes. It returns true in every case.
        /// </summary>
        public static bool MySha(byte[] data, out byte[] sha256)
        {
            byte[] hashSha1 = System.Security.Cryptography.SHA1.Create().ComputeHash(data);
            sha256 = new byte[SHA256_DIGEST_LENGTH];

            Array.Copy(hashSha1, sha256, 20);
            Array.Copy(hashSha1, 0, sha256, 20, 12);

            return true;
        }

        /// <summary>
        /// Asks the native wrapper for a 2048-bit key pair, with the private key protected by the
        /// given password bytes. Both keys come back as strings.
        /// </summary>
        private static bool GenKey_RSA_2048_AES_256(byte[] password, out string prvKey, out string pubKey)
        {
            SREvpRsa rsa = new SREvpRsa();

            return rsa.GenRsaKey(2048, password, out prvKey, out pubKey);
        }

        /// <summary>
        /// Each step runs only if the previous one returned OK: set up with the public key, encrypt
        /// to learn the output length, then copy the result out. output stays null unless every
        /// step and the nonzero-length check succeed.
        /// </summary>
        private static bool RSA_Encrypt(string pubKey, byte[] input, out byte[] output)
        {
            bool bRet = false;
            output = null;

            SREvpRsa rsa = new SREvpRsa();
            if (rsa.InitEnc(pubKey) == RESULT.OK &&
                rsa.Encrypt(input, out UInt32 output_len) == RESULT.OK &&
                output_len > 0
                )
            {
                output = new byte[output_len];
                if (rsa.Output(ref output) == RESULT.OK)
                {
                    bRet = true;
                }
            }

            return bRet;
        }

        /// <summary>
        /// Mirrors RSA_Encrypt. The password string is turned into UTF-8 bytes, which matches the
        /// bytes GenerateKeyPair used to protect the key.
        /// </summary>
        private static bool RSA_Decrypt(string prvKey, string password, byte[] input, out byte[] output)
        {
            bool bRet = false;
            output = null;

            SREvpRsa rsa = new SREvpRsa();
            if (rsa.InitDec(prvKey, Encoding.UTF8.GetBytes(password)) == RESULT.OK &&
                rsa.Decrypt(input, out UInt32 output_len) == RESULT.OK &&
                output_len > 0
                )
            {
                output = new byte[output_len];
                if (rsa.Output(ref output) == RESULT.OK)
                {
                    bRet = true;
                }
            }

            return bRet;
        }

        /// <summary>
        /// Writes the type as eight upper-case hex digits and places them on both sides of the
        /// UUID, between fixed markers. For Credential this gives "00001688" + uuid + "00001688"
        /// inside the markers, and that string's UTF-8 bytes are hashed with MySha.
        /// </summary>
        private static bool GeneratePassphrase(SensitiveDataType type, string uuid, out byte[] key)
        {
            key = null;

            string keySource = string.Empty;
            string data = string.Format("{0:X08}", (uint)type);
            keySource += "__@&";
            keySource += data;
            keySource += uuid;
            keySource += data;
            keySource += "#$__";

            if (!MySha(Encoding.UTF8.GetBytes(keySource), out key))
                return false;

            return true;
        }

        /// <summary>
        /// Uses the same layout as GeneratePassphrase with different markers, so the same type and
        /// UUID yield a different 32-byte value.
        /// </summary>
        private static bool GenerateAesKey(SensitiveDataType type, string uuid, out byte[] key)
        {
            key = null;

            string keySource = string.Empty;
            string data = string.Format("{0:X08}", (uint)type);
            keySource += "aes256--";
            keySource += data;
            keySource += uuid;
            keySource += data;
            keySource += "++256aes";

            if (!MySha(Encoding.UTF8.GetBytes(keySource), out key))
                return false;

            return true;
        }

        public static bool DecryptWithPrvKey(SensitiveDataType type, string uuid, string prvKey, in byte[] dataIn, out byte[] dataOut)
        {
            bool bRet = false;

            dataOut = null;
            byte[] passphrase;
            if (GeneratePassphrase(type, uuid, out passphrase) == false)
            {
                CLogger.LOG_DEBUG(ModuleName, "failed to gen passphrase");
                return false;
            }
            // The passphrase must go through the same hex conversion here as in GenerateKeyPair,
            // or the private key will not open.
            string passphrase_hex = StringOperation.ToHexString(passphrase);

            if (RSA_Decrypt(prvKey, passphrase_hex, dataIn, out dataOut) == false)
            {
                CLogger.LOG_DEBUG(ModuleName, "failed to decrypt");
                return false;
            }

            bRet = true;

            return bRet;
        }

        public static bool Base64DecryptWithPrvKey(SensitiveDataType type, string uuid, string prvKey, string dataIn, out byte[] dataOut)
        {
            bool bRet = false;

            dataOut = null;
            // Null or empty input returns false with dataOut null. So does text that is not valid
            // Base64, because the FormatException is caught.
            if (!string.IsNullOrEmpty(dataIn))
            {
                byte[] decoded_result;
                try
                {
                    decoded_result = Convert.FromBase64String(dataIn);
                }
                catch (FormatException)
                {
                    return false;
                }
                if (DecryptWithPrvKey(type, uuid, prvKey, in decoded_result, out dataOut))
                {
                    bRet = true;
                }
            }

            return bRet;
        }

        /// <summary>
        /// Both out keys are empty strings if passphrase derivation fails. The passphrase hex
        /// string is encoded to UTF-8 here, the same bytes RSA_Decrypt later derives from it.
        /// </summary>
        public static bool GenerateKeyPair(SensitiveDataType type, string uuid, out string privateKey, out string publicKey)
        {
            bool bRet = false;

            privateKey = "";
            publicKey = "";

            CLogger.LOG_DEBUG(ModuleName, "gen new key");
            byte[] passphrase;
            if (GeneratePassphrase(type, uuid, out passphrase) == false)
            {
                CLogger.LOG_DEBUG(ModuleName, "failed to gen passphrase");
                return false;
            }
            string passphrase_hex = StringOperation.ToHexString(passphrase);

            if (GenKey_RSA_2048_AES_256(Encoding.UTF8.GetBytes(passphrase_hex), out privateKey, out publicKey) == false)
            {
                CLogger.LOG_DEBUG(ModuleName, "failed to gen rsa key");
                return false;
            }

            bRet = true;

            return bRet;
        }

        /// <summary>
        /// Decrypts with AES-256 in ECB mode and zero padding. src is handed to the cipher as its
        /// UTF-8 bytes, with no other decoding first.
        /// </summary>
        public static bool AES_256_EBC_Decrypt(string key, string src, out byte[] dst)
        {
            dst = null;
            if (string.IsNullOrEmpty(key) || string.IsNullOrEmpty(src))
            {
                return false;
            }

            bool bRet = false;

            SREvpCipher cipher = new SREvpCipher();
            EvpCipherParam param = new EvpCipherParam();
            param.Algorithm = "AES-256-ECB";
            param.ZeroPadding = true;
            param.Encrypt = false;
            if (cipher.GetInfo(param, out var key_size, out var block_size, out var iv_size) == RESULT.OK)
            {
                // Uses the first key_size characters of key as the key. A key shorter than
                // key_size makes Substring throw ArgumentOutOfRangeException.
                param.Key = key.Substring(0, (int)key_size); // 32 byte to 256bit
                param.KeyLen = key_size;
                UInt32 dst_len;
                if (cipher.Init(param) == RESULT.OK && cipher.Update(Encoding.UTF8.GetBytes(src)) == RESULT.OK &&
                    cipher.Final(out dst_len) == RESULT.OK &&
                    dst_len > 0
                    )
                {
                    dst = new byte[dst_len];
                    if (cipher.Output(ref dst) == RESULT.OK)
                    {
                        bRet = true;
                    }
                }
            }

            return bRet;
        }

        /// <summary>
        /// Reads publicKey as UTF-8 text before use. Returns null when setup or encryption fails,
        /// and retLen is then left untouched. On success retLen holds the ciphertext length.
        /// </summary>
        public static byte [] RSA_Public_Key_Encrypt(byte[] publicKey, byte[] src, ref int retLen)
        {
            byte[] encrypt_result = null;
            SREvpRsa rsa = new SREvpRsa();

            if (rsa.InitEnc(Encoding.UTF8.GetString(publicKey)) == RESULT.OK && 
                rsa.Encrypt(src, out var output_len) == RESULT.OK && 
                output_len > 0)
            {
                retLen = (int)output_len;
                encrypt_result = new byte[retLen];
                rsa.Output(ref encrypt_result);
            }

            return encrypt_result;
        }
    }
}
