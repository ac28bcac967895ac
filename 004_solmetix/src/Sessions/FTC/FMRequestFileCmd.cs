using System;

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// A 16-byte file command: three ushorts, two bytes, then an embedded 8-byte FileInfo2.
    /// </summary>
    public class FMRequestFileCmd
    {
        public const int LEN = 16;
        public const int FieldCount = 6;
        public ushort CmdType;
        public ushort Index;
        public ushort FileCount;
        public byte ForcedCmd;
        public byte Reserved;
        public FileInfo2 FMFileInfo;
        private int[] _layoutTable = new int[]
        {
            2,
            2,
            2,
            1,
            1,
            8
        };
        public FMRequestFileCmd()
        {
            FMFileInfo = new FileInfo2();
        }
        /// <summary>
        /// Serializes into the buffer. The single-byte fields reuse the 2-byte array left by
        /// FileCount, and only its first byte is copied.
        /// </summary>
        public int Read(byte[] buffer, int nOffset, int nCount)
        {
            int nOffsetStart = nOffset;
            int nOffsetMove = nOffsetStart;
            int nOffsetEnd = nOffset + nCount;
            byte[] bufFieldValue = null;
            for (int i = 0; i < 6; i++)
            {
                switch (i)
                {
                    case 0:
                        bufFieldValue = BitConverter.GetBytes(CmdType);
                        break;
                    case 1:
                        bufFieldValue = BitConverter.GetBytes(Index);
                        break;
                    case 2:
                        bufFieldValue = BitConverter.GetBytes(FileCount);
                        break;
                    case 3:
                        bufFieldValue[0] = ForcedCmd;
                        break;
                    case 4:
                        bufFieldValue[0] = Reserved;
                        break;
                    // The scratch array is grown to 8 bytes so the nested record can be serialized
                    // into it first, and then copied as a whole.
                    case 5:
                        if (bufFieldValue.Length < _layoutTable[i])
                        {
                            Array.Resize(ref bufFieldValue, _layoutTable[i]);
                        }
                        FMFileInfo.Read(bufFieldValue, 0, _layoutTable[i]);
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
        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            int nOffsetCurrent = nOffset;
            int nLmedCount = nOffsetCurrent + nCount;
            for (int i = 0; i < 6; i++)
            {
                switch (i)
                {
                    case 0:
                        CmdType = BitConverter.ToUInt16(buffer, nOffsetCurrent);
                        break;
                    case 1:
                        Index = BitConverter.ToUInt16(buffer, nOffsetCurrent);
                        break;
                    case 2:
                        FileCount = BitConverter.ToUInt16(buffer, nOffsetCurrent);
                        break;
                    case 3:
                        ForcedCmd = buffer[nOffsetCurrent];
                        break;
                    case 4:
                        Reserved = buffer[nOffsetCurrent];
                        break;
                    // The nested record is parsed in place, from this command's buffer.
                    case 5:
                        FMFileInfo.Write(buffer, nOffsetCurrent, _layoutTable[i]);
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
