/*
 * Encrypts and decrypts byte arrays with AES under a caller-supplied key, without padding, and the
 * output is always exactly 16 bytes longer than the plain text. Inputs of one block or more go
 * through a CBC chain that starts with a fresh random IV block, and a short tail is handled by
 * ciphertext stealing. Inputs under a block are masked with random bytes and sealed in one
 * encrypted block. The decrypt entry point picks its branch by the same length rule, since short
 * plain text always yields 17 to 31 bytes and longer plain text at least 32. All block work uses
 * single-block ECB transforms from CreateCryptorEx, and exceptions inside the transforms are
 * caught rather than passed to the caller.
 */
using System;
using System.Security.Cryptography;
using System.Text;

#pragma warning disable CA1416

namespace solmetix.Utilities
{
    public class AesApiCrypto
    {
        /// <summary>
        /// AES block size in bytes; every offset and length below counts in these units.
        /// </summary>
        private static int BLOCK_LEN = 16;

        public static byte[] AesApiEncrypt(byte[] plainText, byte[] key)
        {
            if (plainText == null || plainText.Length == 0)
            {
                return null;
            }

            // Returns null for a key whose length is zero or not a multiple of 8. AES itself takes
            // 16, 24 or 32 bytes, so another multiple of 8 passes here but makes setting the key
            // throw inside the chosen branch, whose catch then gives null.
            if (key == null || key.Length == 0 || key.Length % 8 != 0)
            {
                return null;
            }

            // Exactly 16 bytes takes the chained path and gives 32 bytes of output; 15 bytes takes
            // the single-block path and gives 31.
            if (plainText.Length >= BLOCK_LEN)
            {
                return AesApiEncryptMoreThanOneBlocks(plainText, key);
            }
            else
            {
                return AesApiEncryptLessThanOneBlocks(plainText, key);
            }
        }

        public static byte[] AesApiDecrypt(byte[] cipherText, byte[] key)
        {
            if (cipherText == null || cipherText.Length == 0)
            {
                return null;
            }

            if (key == null || key.Length == 0 || key.Length % 8 != 0)
            {
                return null;
            }

            // This split at 32 mirrors the encrypt split at 16, because both encrypt paths add
            // exactly one block: plain text of 16 bytes or more gives 32 or more, and shorter
            // plain text gives 17 to 31.
            if (cipherText.Length >= 2 * BLOCK_LEN)
            {
                return AesApiDecryptMoreThanTwoBlocks(cipherText, key);
            }
            else
            {
                return AesApiDecryptLessThanTwoBlocks(cipherText, key);
            }
        }

        /// <summary>
        /// CBC encryption that writes a random IV block first and uses ciphertext stealing for a
        /// partial last block. Example, 20 bytes: C1 = E(IV xor P1); the output is the IV, then
        /// E((P2 xor C1[0..4)) followed by C1[4..16)), then the first 4 bytes of C1, 36 bytes in
        /// all.
        /// </summary>
        private static byte[] AesApiEncryptMoreThanOneBlocks(byte[] plainText, byte[] key)
        {
            if (plainText == null || plainText.Length < BLOCK_LEN)
            {
                return null;
            }

            // buf[0] and buf[1] hold the chaining value and the next plain block, in either order
            // because they are only XORed. buf[2] takes the look-ahead chunk, and buf[3] is
            // scratch for the rotation.
            byte[][] buf = new byte[4][];
            int tempLen = 0;
            int cryptLen = BLOCK_LEN;
            int i;
            int alllen = plainText.Length;
            int buflen = 0;

            for (i = 0; i < 4; i++)
            {
                buf[i] = new byte[BLOCK_LEN];
            }

            FillRand(ref buf[0]);
            int outLen = 0;
            // The IV plus as many bytes as the plain text.
            byte[] cipherText = new byte[plainText.Length + BLOCK_LEN];
            System.Array.Clear(cipherText, 0, cipherText.Length);

            System.Array.Copy(buf[0], 0, cipherText, 0, BLOCK_LEN);
            outLen += BLOCK_LEN;

            // The first block is taken before the loop so that each pass can read the following
            // chunk ahead and know whether the block it is about to encrypt is followed by a
            // partial tail.
            System.Array.Copy(plainText, 0, buf[1], 0, BLOCK_LEN);
            buflen += BLOCK_LEN;
            alllen -= BLOCK_LEN;

            try
            {
                ICryptoTransform cryptor = CreateCryptorEx(key, true);
                if (cryptor == null)
                {
                    return null;
                }

                do
                {
                    // tempLen is 16 for a full following block and 1 to 15 for a tail. It is 0
                    // when the length is a multiple of 16, which ends the loop after this block is
                    // written whole.
                    if (alllen < BLOCK_LEN)
                    {
                        tempLen = alllen;
                    }
                    else
                    {
                        tempLen = BLOCK_LEN;
                    }

                    System.Array.Copy(plainText, buflen, buf[2], 0, tempLen);
                    buflen += tempLen;
                    alllen -= tempLen;

                    for (i = 0; i < BLOCK_LEN; i++)
                    {
                        buf[0][i] ^= buf[1][i];
                    }
                    // CBC step: the new ciphertext block is E(plain xor previous ciphertext), with
                    // the IV as the previous block on the first pass.
                    buf[0] = cryptor.TransformFinalBlock(buf[0], 0, BLOCK_LEN);

                    // Ciphertext stealing: the tail is XORed with the start of this ciphertext
                    // block, filled out with that block's remaining bytes and encrypted. That full
                    // block is written before the first tempLen bytes of the current block, so the
                    // output needs no padding.
                    if (tempLen > 0 && tempLen < BLOCK_LEN)
                    {
                        for (i = 0; i < tempLen; i++)
                        {
                            buf[2][i] ^= buf[0][i];
                        }

                        for (i = tempLen; i < BLOCK_LEN; i++)
                        {
                            buf[2][i] = buf[0][i];
                        }

                        buf[2] = cryptor.TransformFinalBlock(buf[2], 0, BLOCK_LEN);
                        System.Array.Copy(buf[2], 0, cipherText, outLen, BLOCK_LEN);
                        outLen += BLOCK_LEN;
                        cryptLen = tempLen;
                    }

                    System.Array.Copy(buf[0], 0, cipherText, outLen, cryptLen);
                    outLen += cryptLen;
                    // Rotates through buf[3]: the chunk just read becomes buf[0] and the new
                    // ciphertext block becomes buf[1], ready for the next XOR.
                    System.Array.Copy(buf[2], 0, buf[3], 0, BLOCK_LEN);
                    System.Array.Copy(buf[1], 0, buf[2], 0, BLOCK_LEN);
                    System.Array.Copy(buf[0], 0, buf[1], 0, BLOCK_LEN);
                    System.Array.Copy(buf[3], 0, buf[0], 0, BLOCK_LEN);

                } while (tempLen == BLOCK_LEN);
            }
            catch (Exception e)
            {
                cipherText = null;
            }

            return cipherText;
        }

        private static byte[] AesApiEncryptLessThanOneBlocks(byte[] plainText, byte[] key)
        {
            if (plainText == null || plainText.Length >= BLOCK_LEN)
            {
                return null;
            }

            byte[] buf = new byte[2 * BLOCK_LEN];

            // The plain text, masked with the first random bytes, fills the end of the second
            // block; the output is the mask and then that block encrypted, as
            // AesApiDecryptLessThanTwoBlocks reads it.
            int pos = 2 * BLOCK_LEN - plainText.Length;
            // All 32 bytes start random, so the second block's bytes before pos stay random
            // filler. Example, 5 bytes: pos is 27, bytes 16 to 26 stay random, and the output is 5
            // mask bytes plus one 16-byte block, 21 in all.
            FillRand(ref buf);
            System.Array.Copy(plainText, 0, buf, pos, plainText.Length);
            for (int i = 0; i < plainText.Length; i++)
            {
                buf[pos + i] ^= buf[i];
            }

            byte[] cipherText = null;

            try
            {
                ICryptoTransform cryptor = CreateCryptorEx(key, true);
                if (cryptor == null)
                {
                    return null;
                }

                // Only the second half is encrypted, in place; the first plainText.Length bytes of
                // the first half stay in the clear as the mask that decryption needs.
                System.Array.Copy(cryptor.TransformFinalBlock(buf, BLOCK_LEN, BLOCK_LEN), 0, buf, BLOCK_LEN, BLOCK_LEN);
                cipherText = new byte[BLOCK_LEN + plainText.Length];
                System.Array.Copy(buf, 0, cipherText, 0, plainText.Length);
                System.Array.Copy(buf, BLOCK_LEN, cipherText, plainText.Length, BLOCK_LEN);
            }
            catch (Exception e)
            {
            }

            return cipherText;
        }

        /// <summary>
        /// Fills the whole array with cryptographically strong random bytes, whatever its length.
        /// </summary>
        private static void FillRand(ref byte[] buf)
        {
            RandomNumberGenerator rng = RandomNumberGenerator.Create();
            rng.GetBytes(buf);
        }

        /// <summary>
        /// Undoes AesApiEncryptMoreThanOneBlocks. The first block is the IV and the second the
        /// first ciphertext block. Each pass reads the following chunk first, because a partial
        /// chunk means buf[1] is the stolen block and must be handled together with that chunk.
        /// </summary>
        private static byte[] AesApiDecryptMoreThanTwoBlocks(byte[] cipherText, byte[] key)
        {
            if (cipherText == null || cipherText.Length < 2 * BLOCK_LEN)
            {
                return null;
            }

            byte[] plainText = null;
            int outLen = 0;
            byte[][] buf = new byte[4][];
            int tempLen = 0, cryptLen = BLOCK_LEN, i;
            int alllen;
            int buflen = 0;

            for (i = 0; i < 4; i++)
            {
                buf[i] = new byte[BLOCK_LEN];
            }

            System.Array.Copy(cipherText, 0, buf[0], 0, BLOCK_LEN);
            System.Array.Copy(cipherText, BLOCK_LEN, buf[1], 0, BLOCK_LEN);
            alllen = cipherText.Length - 2 * BLOCK_LEN;
            buflen = 2 * BLOCK_LEN;

            try
            {
                ICryptoTransform cryptor = CreateCryptorEx(key, false);
                if (cryptor == null)
                {
                    return null;
                }

                // The plain text is the ciphertext minus the IV block; for example, 36 bytes in
                // gives 20 out.
                plainText = new byte[cipherText.Length - BLOCK_LEN];

                do
                {
                    if (alllen < BLOCK_LEN)
                    {
                        tempLen = alllen;
                    }
                    else
                    {
                        tempLen = BLOCK_LEN;
                    }

                    System.Array.Copy(cipherText, buflen, buf[2], 0, tempLen);
                    buflen += tempLen;
                    alllen -= tempLen;

                    buf[3] = cryptor.TransformFinalBlock(buf[1], 0, BLOCK_LEN);

                    // A full or empty look-ahead means buf[1] is an ordinary CBC block: plain =
                    // D(block) xor previous ciphertext.
                    if (tempLen == 0 || tempLen == BLOCK_LEN)
                    {
                        for (i = 0; i < BLOCK_LEN; i++)
                        {
                            buf[3][i] ^= buf[0][i];
                        }
                    }
                    else
                    {
                        // Partial tail: D(buf[1]) is the tail XORed with the start of the last
                        // real ciphertext block, followed by that block's remaining bytes. XORing
                        // with the tail bytes recovers the plain tail. Copying the remaining bytes
                        // back rebuilds that ciphertext block in buf[2], which is then decrypted
                        // and XORed with buf[0] to give the full block that comes before the tail.
                        for (i = 0; i < tempLen; i++)
                        {
                            buf[3][i] ^= buf[2][i];
                        }

                        for (i = tempLen; i < BLOCK_LEN; i++)
                        {
                            buf[2][i] = buf[3][i];
                        }

                        buf[2] = cryptor.TransformFinalBlock(buf[2], 0, BLOCK_LEN);
                        for (i = 0; i < BLOCK_LEN; i++)
                        {
                            buf[2][i] ^= buf[0][i];
                        }

                        System.Array.Copy(buf[2], 0, plainText, outLen, BLOCK_LEN);
                        outLen += BLOCK_LEN;
                        cryptLen = tempLen;
                    }

                    System.Array.Copy(buf[3], 0, plainText, outLen, cryptLen);
                    outLen += cryptLen;
                    // Rotation: the block just decrypted moves to buf[0] as the next chaining
                    // value, and the look-ahead chunk moves to buf[1].
                    System.Array.Copy(buf[0], 0, buf[3], 0, BLOCK_LEN);
                    System.Array.Copy(buf[1], 0, buf[0], 0, BLOCK_LEN);
                    System.Array.Copy(buf[2], 0, buf[1], 0, BLOCK_LEN);
                    System.Array.Copy(buf[3], 0, buf[2], 0, BLOCK_LEN);

                } while (tempLen == BLOCK_LEN);
            }
            catch (Exception e)
            {
            }

            return plainText;
        }

        /// <summary>
        /// Undoes AesApiEncryptLessThanOneBlocks for inputs of 16 to 31 bytes: the leading
        /// length-minus-16 bytes are the mask, and the rest is the encrypted block.
        /// </summary>
        private static byte[] AesApiDecryptLessThanTwoBlocks(byte[] cipherText, byte[] key)
        {
            if (cipherText == null || cipherText.Length >= 2 * BLOCK_LEN || cipherText.Length < BLOCK_LEN)
            {
                return null;
            }

            byte[] buf = new byte[2 * BLOCK_LEN];
            System.Array.Copy(cipherText, 0, buf, 0, cipherText.Length);
            byte[] plainText = null;

            try
            {
                ICryptoTransform cryptor = CreateCryptorEx(key, false);
                if (cryptor == null)
                {
                    return null;
                }

                int buflen = cipherText.Length - BLOCK_LEN;
                // The block is decrypted in place at offset buflen, so its last buflen bytes, the
                // masked plain text, land at offset 16 while the mask at 0 to buflen-1 is left
                // untouched. Example, 21 bytes: buflen is 5, the block sits at 5 to 20, and the
                // masked text at 16 to 20.
                System.Array.Copy(cryptor.TransformFinalBlock(buf, buflen, BLOCK_LEN), 0, buf, buflen, BLOCK_LEN);
                for (int i = 0; i < buflen; i++)
                {
                    buf[BLOCK_LEN + i] ^= buf[i];
                }

                plainText = new byte[buflen];
                System.Array.Copy(buf, BLOCK_LEN, plainText, 0, buflen);
            }
            catch (Exception e)
            {
            }

            return plainText;
        }

        private static ICryptoTransform CreateCryptorEx(byte[] key, bool encrypt)
        {
            byte[] IV = new byte[BLOCK_LEN];
            System.Array.Clear(IV, 0, IV.Length);

            // Each TransformFinalBlock call encrypts one block on its own and the callers do the
            // chaining, so the mode is ECB: a CBC transform with a zero IV gives the same only
            // where it resets after every final block, which Mono's does not.
            Aes des = Aes.Create();
            des.Mode = CipherMode.ECB;
            des.Key = key;
            des.IV = IV;
            // No padding, because every caller passes exactly one 16-byte block to
            // TransformFinalBlock.
            des.Padding = PaddingMode.None;

            ICryptoTransform retTransform = null;
            try
            {
                // Errors from creating the transform give null. An unusable key already throws at
                // the Key setter above, and that exception lands in the caller's try.
                if (encrypt)
                {
                    retTransform = des.CreateEncryptor(des.Key, des.IV);
                }
                else
                {
                    retTransform = des.CreateDecryptor(des.Key, des.IV);
                }
            }
            catch (Exception)
            {
            }
            return retTransform;
        }
    }
}
