using System;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// An 8-byte size record: SizeHigh is written first, then SizeLow, each as 4 bytes.
    /// </summary>
    public class FileInfo2
    {
        public const int LEN = 8;
        public const int FieldCount = 2;
        public uint SizeHigh;
        public uint SizeLow;
        private int[] _layoutTable = new int[]
        {
            4,
            4
        };
        public FileInfo2()
        {
        }
        /// <summary>
        /// Serializes into the buffer; only whole fields are written.
        /// </summary>
        public int Read(byte[] buffer, int nOffset, int nCount)
        {
            int nOffsetStart = nOffset;
            int nOffsetMove = nOffsetStart;
            int nOffsetEnd = nOffset + nCount;
            byte[] bufFieldValue = null;
            for (int i = 0; i < 2; i++)
            {
                switch (i)
                {
                    case 0:
                        bufFieldValue = BitConverter.GetBytes(SizeHigh);
                        break;
                    case 1:
                        bufFieldValue = BitConverter.GetBytes(SizeLow);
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
        /// Parses from the buffer; each field is read before the bound check.
        /// </summary>
        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            int nOffsetCurrent = nOffset;
            int nLmedCount = nOffsetCurrent + nCount;
            for (int i = 0; i < 2; i++)
            {
                switch (i)
                {
                    case 0:
                        SizeHigh = BitConverter.ToUInt32(buffer, nOffsetCurrent);
                        break;
                    case 1:
                        SizeLow = BitConverter.ToUInt32(buffer, nOffsetCurrent);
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
