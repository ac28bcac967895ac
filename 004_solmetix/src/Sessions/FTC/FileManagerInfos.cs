using System;
using solmetix.SrDataCh;

namespace solmetix.Sessions.FTC
{
    // Records of the legacy file manager's list data, little endian as the rest of the channel. Each
    // Write(buffer, offset, count) reads one record from the buffer (the naming of FMRequestInfo);
    // a record that does not fit in count bytes leaves the fields it can't read as they were.

    /// <summary>
    /// A 64-bit value sent as its high then its low 32 bits.
    /// </summary>
    public struct HLValue
    {
        public UInt32 HighValue;
        public UInt32 LowValue;

        public void Write(byte[] buffer, int nOffset)
        {
            HighValue = BitConverter.ToUInt32(buffer, nOffset);
            LowValue = BitConverter.ToUInt32(buffer, nOffset + 4);
        }
    }

    /// <summary>
    /// Head of a shares response: the number of share links, then of drives.
    /// </summary>
    public class RootHeader
    {
        public const int LEN = 2;
        public Byte RootLinkCount;
        public Byte DriveCount;

        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            if (nCount < LEN || nOffset + LEN > buffer.Length)
                return;
            RootLinkCount = buffer[nOffset];
            DriveCount = buffer[nOffset + 1];
        }
    }

    public class RootLinkInfo
    {
        public const int LEN = 8;
        public UInt32 RootLinkId;
        public UInt32 IconIdx;

        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            if (nCount < LEN || nOffset + LEN > buffer.Length)
                return;
            RootLinkId = BitConverter.ToUInt32(buffer, nOffset);
            IconIdx = BitConverter.ToUInt32(buffer, nOffset + 4);
        }
    }

    public class FMDriveInfo
    {
        public const int LEN = 4;
        public Byte DriveType;
        public Byte Drive;
        public UInt16 IconIdx;

        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            if (nCount < LEN || nOffset + LEN > buffer.Length)
                return;
            DriveType = buffer[nOffset];
            Drive = buffer[nOffset + 1];
            IconIdx = BitConverter.ToUInt16(buffer, nOffset + 2);
        }
    }

    /// <summary>
    /// Head of a cloud folder listing.
    /// </summary>
    public class RootLinkInfoHeader
    {
        public const int LEN = 8;
        public Int32 FileNum;
        public UInt32 Reserved;

        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            if (nCount < LEN || nOffset + LEN > buffer.Length)
                return;
            FileNum = BitConverter.ToInt32(buffer, nOffset);
            Reserved = BitConverter.ToUInt32(buffer, nOffset + 4);
        }
    }

    /// <summary>
    /// Head of a folder listing or search result: the number of entries.
    /// </summary>
    public class FileInfoHeader
    {
        public const int LEN = 2;
        public UInt16 FileNum;

        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            if (nCount < LEN || nOffset + LEN > buffer.Length)
                return;
            FileNum = BitConverter.ToUInt16(buffer, nOffset);
        }
    }

    /// <summary>
    /// One entry of a folder listing: sequence, attributes, icon, size and last access time.
    /// </summary>
    public class FileManagerFileInfo
    {
        public const int LEN = 28;
        public UInt32 Seq;
        public UInt32 Attribute;
        public Int32 IconIdx;
        public HLValue HLSize;
        public HLValue HLLAccessTime;

        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            if (nCount < LEN || nOffset + LEN > buffer.Length)
                return;
            Seq = BitConverter.ToUInt32(buffer, nOffset);
            Attribute = BitConverter.ToUInt32(buffer, nOffset + 4);
            IconIdx = BitConverter.ToInt32(buffer, nOffset + 8);
            HLSize.Write(buffer, nOffset + 12);
            HLLAccessTime.Write(buffer, nOffset + 20);
        }
    }

    /// <summary>
    /// One entry of a search result; the same record as a listing entry.
    /// </summary>
    public class SearchInfo : FileManagerFileInfo
    {
    }

    public class IconInfoHeader
    {
        public const int LEN = 2;
        public UInt16 IconNum;

        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            if (nCount < LEN || nOffset + LEN > buffer.Length)
                return;
            IconNum = BitConverter.ToUInt16(buffer, nOffset);
        }
    }

    /// <summary>
    /// Where icon Idx lies in the icon data: its offset from the start of the data file and its size.
    /// </summary>
    public class IdxIconInfo
    {
        public const int LEN = 12;
        public UInt32 Idx;
        public UInt32 Offset;
        public UInt32 Size;

        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            if (nCount < LEN || nOffset + LEN > buffer.Length)
                return;
            Idx = BitConverter.ToUInt32(buffer, nOffset);
            Offset = BitConverter.ToUInt32(buffer, nOffset + 4);
            Size = BitConverter.ToUInt32(buffer, nOffset + 8);
        }
    }

    /// <summary>
    /// A received file transfer: its header and data.
    /// </summary>
    public class FileTransferPackage
    {
        public FileTransferHeader Header = new FileTransferHeader();
        public Byte[] Data;
    }
}
