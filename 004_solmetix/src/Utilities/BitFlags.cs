/*
 * A growable set of numbered bit flags stored little-endian, with bit n in byte n/8 at position
 * n%8. The flags convert to and from hexadecimal text in which the rightmost two digits are byte
 * 0. Reading a bit beyond the array gives false, while setting one grows the array.
 * ThreadSafeBitFlags puts reading, setting and parsing under one lock and adds an atomic
 * test-and-set.
 */
using System;

namespace solmetix.Utilities
{
    public class BitFlags
    {
        byte[] _bitmap;

        public BitFlags(int initialSize = 64) 
        {
            Init(initialSize);
        }

        public BitFlags(string hexString) 
        {
            Init();
            FromHexString(hexString);
        }

        /// <summary>
        /// 64 bits, starting from the bits of value (a mask).
        /// </summary>
        public BitFlags(uint value)
        {
            Init();
            // Only 32 bits can come from value; bit n of value becomes flag n.
            for (int n = 0; n < 32; n++)
            {
                if ((value & (1u << n)) != 0)
                {
                    _bitmap[n / 8] |= (byte)(1 << (n % 8));
                }
            }
        }

        private void Init(int initialSize = 64)
        {
            // One byte more than initialSize strictly needs: 64 gives 9 bytes, and 0 gives 1.
            int nbytes = initialSize / 8 + 1;
            _bitmap = new byte[nbytes];
            Array.Clear(_bitmap, 0, _bitmap.Length);
        }

        public virtual bool IsFlagOn(uint n)
        {
            int off = (int)(n / 8);
            if (off >= _bitmap.Length)
            {
                return false;
            }

            if ((_bitmap[off] & (1 << (int)(n % 8))) == 0)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// The same test for a bit number given as a 64-bit value (a capability or permission flag).
        /// </summary>
        public bool IsFlagOn(ulong n)
        {
            // The cast keeps the low 32 bits, so 2^32 + 3 tests flag 3.
            return IsFlagOn((uint)n);
        }

        public virtual void SetFlag(uint n, bool on)
        {
            int off = (int)(n / 8);
            // Grows the array to exactly off+1 bytes and keeps the existing bits. This happens
            // even when clearing a flag: clearing flag 100 on 9 bytes grows the array to 13.
            if (off >= _bitmap.Length)
            {
                byte[] _newmap = new byte[off + 1];
                Array.Clear(_newmap, 0, _newmap.Length);
                for (int i = 0; i < _bitmap.Length; i++)
                {
                    _newmap[i] = _bitmap[i];
                }
                _bitmap = _newmap;
            }

            byte flag = (byte)(1 << (int)(n % 8));
            if (on)
            {
                _bitmap[off] |= flag;
            }
            else
            {
                _bitmap[off] &= (byte)~flag;
            }
        }

        public string ToHexString()
        {
            string szRet = "";
            // Walks from the highest byte down. While the text is only "00", the next byte
            // replaces it, so leading zero bytes are dropped but an all-zero map still gives "00".
            // Example: byte 0 = 0x05, byte 1 = 0x01 and the rest 0 gives "0105".
            for (int i = _bitmap.Length - 1; i >= 0; i--)
            {
                if (szRet == "00")
                {
                    szRet = String.Format("{0:X02}", _bitmap[i]);
                }
                else
                {
                    szRet += String.Format("{0:X02}", _bitmap[i]);
                }
            }

            return szRet;
        }

        public virtual bool FromHexString(string hexString)
        {
            bool parasucceed = true;

            // Null or empty input parses as no digits, which succeeds and clears every flag.
            if (String.IsNullOrEmpty(hexString))
            {
                hexString = String.Empty;
            }
            else
            {
                hexString = hexString.ToLower();
            }

            if (hexString.StartsWith("0x"))
            {
                hexString = hexString.Substring(2);
            }
            // The byte count rounds up, and pairs are read from the right so the last two digits
            // become byte 0. For "0x1a3" the text becomes "1a3", and the bytes are 0xA3 and then
            // 0x01 from the lone leading digit.
            int byteCount = hexString.Length / 2 + hexString.Length % 2;            

            byte[] bytes = new byte[byteCount];
            int isubdex = hexString.Length - 2;
            string subHexString = "";
            for (int i = 0; i < bytes.Length; i++)
            {
                if (isubdex < 0)
                {
                    subHexString = hexString.Substring(0, 1);
                }
                else
                {
                    subHexString = hexString.Substring(isubdex, 2);
                }

                try
                {
                    bytes[i] = System.Convert.ToByte(subHexString, 16);
                }
                catch (Exception e)
                {
                    parasucceed = false;
                    break;
                }

                if (isubdex <= 0)
                {
                    break;
                }
                else
                {
                    isubdex = isubdex - 2;
                }
            }

            // An unparsable digit pair leaves the flags unchanged and returns false. Otherwise the
            // array grows if needed but never shrinks, and every bit above the parsed bytes is
            // cleared.
            if (parasucceed)
            {
                if (_bitmap.Length < byteCount)
                {
                    _bitmap = new byte[byteCount];
                }
                Array.Clear(_bitmap, 0, _bitmap.Length);
                Array.Copy(bytes, _bitmap, byteCount);
            }

            return parasucceed;
        }
    }

    public class ThreadSafeBitFlags : BitFlags
    {
        /// <summary>
        /// Field initializers run before the base constructor, so this lock already exists when
        /// BitFlags(string) calls FromHexString and the override below runs.
        /// </summary>
        private readonly object _objLock = new object();

        public ThreadSafeBitFlags() : base()
        {
        }

        public ThreadSafeBitFlags(string hexString) : base(hexString)
        {
        }

        public override bool IsFlagOn(uint n)
        {
            bool retRes = false;
            lock (_objLock)
            {
                retRes = base.IsFlagOn(n);
            }
            return retRes;
        }

        public override void SetFlag(uint n, bool on)
        {
            lock (_objLock)
            {
                base.SetFlag(n, on);
            }
        }

        /// <summary>
        /// Tests and sets under one lock, so two callers cannot both see the old value; returns
        /// true only when the flag actually changed.
        /// </summary>
        public bool SetFlagIfDiffirent(uint n, bool on)
        {
            bool retRes = false;
            lock (_objLock)
            {
                if (base.IsFlagOn(n) != on)
                {
                    base.SetFlag(n, on);
                    retRes = true;
                }
            }
            return retRes;
        }

        public override bool FromHexString(string hexString)
        {
            bool retRes = false;
            lock (_objLock)
            {
                retRes = base.FromHexString(hexString);
            }
            return retRes;
        }
    }
}
