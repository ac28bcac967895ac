using System;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// A 12-byte request header of 1+3+4+2+2 bytes, written in host byte order by BitConverter.
    /// </summary>
    public class FMRequestInfo
    {
        public byte RequestType;
        public byte[] Reserved;
        public uint PersonalizeId;
        public ushort Start;
        public ushort Count;
        private int[] _layoutTable = new int[]
        {
            1,
            3,
            4,
            2,
            2
        };
        public const int LEN = 12;
        public const int FieldCount = 5;
        public FMRequestInfo()
        {
            Reserved = new byte[_layoutTable[1]];
        }
        /// <summary>
        /// Despite its name, serializes the fields into the buffer and returns the bytes written.
        /// It stops at the first field that would pass nOffset+nCount.
        /// </summary>
        public int Read(byte[] buffer, int nOffset, int nCount)
        {
            int nOffsetStart = nOffset;
            int nOffsetMove = nOffsetStart;
            int nOffsetEnd = nOffset + nCount;
            byte[] bufFieldValue = new byte[4];
            for (int i = 0; i < 5; i++)
            {
                switch (i)
                {
                    case 0:
                        bufFieldValue[0] = RequestType;
                        break;
                    // The reserved bytes are always sent as zero, whatever Reserved holds.
                    case 1:
                        Array.Clear(bufFieldValue, 0, _layoutTable[i]);
                        break;
                    case 2:
                        Array.Copy(BitConverter.GetBytes(PersonalizeId), bufFieldValue, _layoutTable[i]);
                        break;
                    case 3:
                        Array.Copy(BitConverter.GetBytes(Start), bufFieldValue, _layoutTable[i]);
                        break;
                    case 4:
                        Array.Copy(BitConverter.GetBytes(Count), bufFieldValue, _layoutTable[i]);
                        break;
                    default:
                        break;
                }
                if (nOffsetMove + _layoutTable[i] > nOffsetEnd)
                {
                    break;
                }
                Array.Copy(bufFieldValue, 0, buffer, nOffsetMove, _layoutTable[i]);
                nOffsetMove += _layoutTable[i];
            }
            return nOffsetMove - nOffsetStart;
        }
        /// <summary>
        /// Despite its name, parses fields from the buffer. The bound is checked only after a field
        /// is read, so a short buffer can throw from BitConverter.
        /// </summary>
        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            int nOffsetCurrent = nOffset;
            int nLmedCount = nOffsetCurrent + ((buffer.Length >= nCount) ? nCount : buffer.Length);
            for (int i = 0; i < _layoutTable.Length; i++)
            {
                switch (i)
                {
                    case 0:
                        RequestType = buffer[nOffsetCurrent];
                        break;
                    case 1:
                        Array.Copy(buffer, nOffsetCurrent, Reserved, 0, _layoutTable[i]);
                        break;
                    case 2:
                        PersonalizeId = BitConverter.ToUInt32(buffer, nOffsetCurrent);
                        break;
                    case 3:
                        Start = BitConverter.ToUInt16(buffer, nOffsetCurrent);
                        break;
                    case 4:
                        Count = BitConverter.ToUInt16(buffer, nOffsetCurrent);
                        break;
                    default:
                        break;
                }
                if (nOffsetCurrent + _layoutTable[i] > nLmedCount)
                {
                    break;
                }
                nOffsetCurrent += _layoutTable[i];
            }
        }
    }
}
