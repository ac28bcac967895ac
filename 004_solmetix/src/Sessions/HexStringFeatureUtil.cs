/*
 * Keeps a fixed-size bitmap of numbered feature flags and converts it to and from hex text. Flag n
 * lives in byte n / 8 at bit n % 8, and the hex text puts the highest byte first, so a bitmap
 * built with SetBitFlag round-trips through GetHexString and ParseHexString. A bitmap can be sized
 * from a flag count, parsed from text, or filled from a 64-bit legacy value.
 */
using System;
using System.Text;

namespace solmetix.Sessions
{
    public class HexStringFeatureUtil
    {
        bool _valid = false;
        int _maxFlags = 0;
        byte[] _bitMapFlag;

        public bool IsValid { get { return _valid; } }

        public HexStringFeatureUtil(int maxFlags)
        {
            _maxFlags = maxFlags;
            // Rounds up to whole bytes: 12 flags need 1 + 1 = 2 bytes.
            int length = (maxFlags / 8) + (((maxFlags % 8) != 0) ? 1 : 0);

            _bitMapFlag = new byte[length];

            Array.Clear(_bitMapFlag, 0, _bitMapFlag.Length);
        }

        /// <summary>
        /// _maxFlags is still 0 while parsing, so the byte count comes from the text alone. If
        /// parsing fails, the bitmap stays null and every flag query returns false.
        /// </summary>
        public HexStringFeatureUtil(string hexCapability)
        {
            if (ParseHexString(hexCapability))
            {
                _maxFlags = _bitMapFlag.Length * 8;
            }
        }

        /// <summary>
        /// Out-of-range flags are refused without change; any accepted call, even one that clears a
        /// bit, marks the bitmap valid.
        /// </summary>
        public bool SetBitFlag(int flag, bool set = true)
        {
            if (flag < 0 || flag >= _maxFlags || _bitMapFlag == null)
            {
                return false;
            }
            int byteOfBitFlag = flag / 8;
            int bitOfBitFlag = flag % 8;
            byte value = (byte)(1 << bitOfBitFlag);
            if (set)
            {
                _bitMapFlag[byteOfBitFlag] |= value;
            }
            else
            {
                _bitMapFlag[byteOfBitFlag] &= (byte)~value;
            }

            _valid = true;

            return true;
        }

        public bool IsFlagOn(int flag)
        {
            if (flag < 0 || flag >= _maxFlags || _bitMapFlag == null)
            {
                return false;
            }
            int byteOfBitFlag = flag / 8;
            int bitOfBitFlag = flag % 8;
            byte value = (byte)(1 << bitOfBitFlag);
            return ((_bitMapFlag[byteOfBitFlag] & value) == value);
        }

        public string GetHexString()
        {
            string hexString = String.Empty;

            if (_bitMapFlag != null)
            {
                // Highest byte first: with flags 0 and 9 set in two bytes, the bytes are 0x01 and
                // 0x02 and the text is "0201".
                for (int i = _bitMapFlag.Length - 1; i >= 0; i--)
                {
                    hexString += _bitMapFlag[i].ToString("X2");
                }
            }
            return hexString;
        }

        public bool ParseHexString(string hexString)
        {
            _valid = false;
            if (string.IsNullOrEmpty(hexString))
            {
                return false;
            }

            // A leading "0x" is dropped and odd-length text gets a leading zero, so "0x1A3"
            // becomes "01A3".
            if (hexString.StartsWith("0x"))
            {
                hexString = hexString.Substring(2);
            }
            if (hexString.Length % 2 != 0)
            {
                hexString = "0" + hexString;
            }
            int length = hexString.Length / 2;
            // The array grows to hold at least _maxFlags bits; bytes beyond the text stay zero.
            if (length * 8 < _maxFlags)
            {
                length = _maxFlags / 8;
                if (_maxFlags % 8 > 0)
                {
                    length++;
                }
            }

            _bitMapFlag = new byte[length];

            Array.Clear(_bitMapFlag, 0, _bitMapFlag.Length);

            // j walks the text left to right while i fills from the top byte down, so "01A3" gives
            // byte 1 = 0x01 and byte 0 = 0xA3, which turns on flags 0, 1, 5, 7 and 8. A pair that
            // is not valid hex becomes 0 instead of failing the parse.
            for (int i = hexString.Length / 2 - 1, j = 0; i >= 0; i--)
            {
                string valueString = hexString.Substring(j, 2);
                try
                {
                    _bitMapFlag[i] = Convert.ToByte(valueString, 16);
                }
                catch (Exception)
                {
                    _bitMapFlag[i] = 0;
                }
                j += 2;
            }

            _valid = true;

            return _valid;
        }

        /// <summary>
        /// Needs a bitmap of at least 8 bytes. The value's bytes are copied in BitConverter's host
        /// order, so on little-endian hosts bit n of the value becomes flag n; any higher bytes are
        /// cleared.
        /// </summary>
        public bool ParseLegacyBitMap(ulong value)
        {
            if (_bitMapFlag == null || _bitMapFlag.Length < 8)
            {
                return false;
            }

            Array.Clear(_bitMapFlag, 0, _bitMapFlag.Length);
            Array.Copy(BitConverter.GetBytes(value), _bitMapFlag, 8);

            return true;
        }
    }
}
