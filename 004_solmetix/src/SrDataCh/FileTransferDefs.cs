using System;
using System.Text;

using solmetix.Utilities;
using System.Runtime.InteropServices;
using solmetix.SrDataCh;
using System.IO;

namespace solmetix.SrDataCh
{
    /// <summary>   A file transfer definitions. </summary>
    public class FileTransferDefs
    {
        /// <summary>   Acknowledge: transfer. </summary>
        public const ushort TS_ACK_TRANS = 0;
        /// <summary>   Acknowledge: file open error, in use. </summary>
        public const ushort TS_ACK_FO_ERR_INUSED = 65529 - 2;
        /// <summary>   Acknowledge: file open error. </summary>
        public const ushort TS_ACK_FO_ERR = 65529 - 1;
        /// <summary>   The exists path. </summary>
        public const ushort TS_ACK_EXISTSPATH = 65529;
        /// <summary>   Acknowledge: reserved character. </summary>
        public const ushort TS_ACK_RESERVEDCHAR = 65530;
        /// <summary>   The nil path. </summary>
        public const ushort TS_ACK_NULLPATH = 65531;
        /// <summary>   Acknowledge: parameter error. </summary>
        public const ushort TS_ACK_PARAMERRR = 65532;
        /// <summary>   Acknowledge: I/O error. </summary>
        public const ushort TS_ACK_IOERRR = 65533;
        /// <summary>   The empty data. </summary>
        public const ushort TS_ACK_EMPTYDATA = 65534;
        /// <summary>   The done. </summary>
        public const ushort TS_ACK_DONE = 65535;
        /// <summary>   The file transfer. </summary>
        public const ushort TS_FILE_TRANS = 0;
        /// <summary>   The file cancel receive. </summary>
        public const ushort TS_FILE_CANCEL_RCV = 1;
        /// <summary>   The file cancel snd. </summary>
        public const ushort TS_FILE_CANCEL_SND = 2;
        /// <summary>   The file resume. </summary>
        public const ushort TS_FILE_RESUME = 3;
        /// <summary>   The file transfer acknowledge. </summary>
        public const ushort TS_FILE_TRANS_ACK = 4;
        /// <summary>   The file MD5 error. </summary>
        public const ushort TS_FILE_ERRMD5 = 65534 - 2;
        /// <summary>   The file notexist. </summary>
        public const ushort TS_FILE_NOTEXIST = 65534 - 1;
        /// <summary>   The request packet. </summary>
        public const ushort TS_REQ_PKT = 65534;
        /// <summary>   The done. </summary>
        public const ushort TS_DONE = 65535;

        /// <summary>   Type of the information root. </summary>
        public const ushort INFTYPE_ROOT = 0;
        /// <summary>   Type of the information rootlink. </summary>
        public const ushort INFTYPE_ROOTLINK = 1;
        /// <summary>   Type of the information file. </summary>
        public const ushort INFTYPE_FILE = 2;
        /// <summary>   Type of the information search. </summary>
        public const ushort INFTYPE_SEARCH = 3;
        /// <summary>   Type of the informative file cp. </summary>
        public const ushort INFTYPE_FILECP = 256;
        /// <summary>   Type of the informative file drag. </summary>
        public const ushort INFTYPE_FILEDRAG = 257;
        /// <summary>   Type of the informative ftc file request. </summary>
        public const ushort INFTYPE_FTC_FILE_REQUEST = 258;
        /// <summary>   Type of the information SRS setting. </summary>
        public const ushort INFTYPE_SRS_SETTING = 246;
        /// <summary>   Type of the informational share screen. </summary>
        public const ushort INFTYPE_SHARE_SCREEN = 247;
        /// <summary>   Type of the informational display list. </summary>
        public const ushort INFTYPE_DISPLAY_LIST = 248;
        /// <summary>   Type of the information sessions information. </summary>
        public const ushort INFTYPE_SESSIONS_INFO = 249;
        /// <summary>   Type of the information chat. </summary>
        public const ushort INFTYPE_CHAT = 250;
        /// <summary>   Type of the informational print. </summary>
        public const ushort INFTYPE_PRINT = 251;
        /// <summary>   Type of the informational profile. </summary>
        public const ushort INFTYPE_PROFILE = 252;
        /// <summary>   Type of the information clipboard. </summary>
        public const ushort INFTYPE_CLIPBOARD = 253;
        /// <summary>   Type of the information icon. </summary>
        public const ushort INFTYPE_ICON = 254;
        /// <summary>   Type of the informational cursor. </summary>
        public const ushort INFTYPE_CURSOR = 255;
        /// <summary>   Type of the informational ar text. </summary>
        public const ushort INFTYPE_AR_TEXT = 260;
        /// <summary>   Information about the informational zip. </summary>
        public const ushort INFTYPE_ZIPINFO = 32768;

        /// <summary>   Type of the command delete. </summary>
        public const ushort CMMDTYPE_DELETE = 1;
        /// <summary>   Type of the command rename. </summary>
        public const ushort CMMDTYPE_RENAME = 2;
        /// <summary>   Type of the command copy. </summary>
        public const ushort CMMDTYPE_COPY = 3;
        /// <summary>   Type of the command move. </summary>
        public const ushort CMMDTYPE_MOVE = 4;
        /// <summary>   Type of the command newfolder. </summary>
        public const ushort CMMDTYPE_NEWFOLDER = 5;
        /// <summary>   Type of the command download. </summary>
        public const ushort CMMDTYPE_DOWNLOAD = 6;
        /// <summary>   Type of the command upload. </summary>
        public const ushort CMMDTYPE_UPLOAD = 7;

        /// <summary>   File attribute: read only. </summary>
        public const ulong FILE_ATTRIBUTE_READONLY = 1;
        /// <summary>   File attribute: hidden. </summary>
        public const ulong FILE_ATTRIBUTE_HIDDEN = 2;
        /// <summary>   File attribute: system. </summary>
        public const ulong FILE_ATTRIBUTE_SYSTEM = 4;
        /// <summary>   File attribute: directory. </summary>
        public const ulong FILE_ATTRIBUTE_DIRECTORY = 16;
        /// <summary>   File attribute: archive. </summary>
        public const ulong FILE_ATTRIBUTE_ARCHIVE = 32;
        /// <summary>   File attribute: device. </summary>
        public const ulong FILE_ATTRIBUTE_DEVICE = 64;
        /// <summary>   File attribute: normal. </summary>
        public const ulong FILE_ATTRIBUTE_NORMAL = 128;
        /// <summary>   File attribute: temporary. </summary>
        public const ulong FILE_ATTRIBUTE_TEMPORARY = 256;
        /// <summary>   File attribute: sparse file. </summary>
        public const ulong FILE_ATTRIBUTE_SPARSE_FILE = 512;
        /// <summary>   File attribute: reparse point. </summary>
        public const ulong FILE_ATTRIBUTE_REPARSE_POINT = 1024;
        /// <summary>   File attribute: compressed. </summary>
        public const ulong FILE_ATTRIBUTE_COMPRESSED = 2048;
        /// <summary>   File attribute: offline. </summary>
        public const ulong FILE_ATTRIBUTE_OFFLINE = 4096;
        /// <summary>   File attribute: not content indexed. </summary>
        public const ulong FILE_ATTRIBUTE_NOT_CONTENT_INDEXED = 8192;
        /// <summary>   File attribute: encrypted. </summary>
        public const ulong FILE_ATTRIBUTE_ENCRYPTED = 16384;
        /// <summary>   File attribute: virtual. </summary>
        public const ulong FILE_ATTRIBUTE_VIRTUAL = 65536;
    }

    /// <summary>   Information about the file transfer header. </summary>
    [Serializable]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class FileTransferHeader
    {
        /// <summary>   The length. </summary>
        public const int LEN = 64; 

        /// <summary>   Gets or sets the window parameter. </summary>
        ///
        /// <value> The window parameter. </value>
        public uint WParam { get; set; }
        /// <summary>   Gets or sets the parameter l. </summary>
        ///
        /// <value> The parameter l. </value>
        public uint LParam { get; set; }
        /// <summary>   Gets or sets the size of the data. </summary>
        ///
        /// <value> The size of the data. </value>
        public uint DataSize { get; set; }
        /// <summary>   Gets the type of the file. </summary>
        ///
        /// <value> The type of the file. </value>
        public int FileType { get { return (int)WParam; } }
        /// <summary>   Gets the length of the data. </summary>
        ///
        /// <value> The length of the data. </value>
        public int DataLength { get { return (int)DataSize; } }
        /// <summary>   Gets or sets the version. </summary>
        ///
        /// <value> The version. </value>
        public byte[] Version { get; set; } = new byte[8];
        /// <summary>   Gets or sets the reserved bytes. </summary>
        ///
        /// <value> The reserved bytes. </value>
        public byte[] Res { get; set; } = new byte[44];

        /// <summary>   Default constructor. </summary>
        public FileTransferHeader()
        {
            // The arrays are already zeroed by new. These calls keep the zeroed state explicit for
            // the fixed-size fields.
            Array.Clear(Version, 0, Version.Length);
            Array.Clear(Res, 0, Res.Length);
        }

        /// <summary>   Reads. </summary>
        ///
        /// <param name="buffer">   The buffer. </param>
        /// <param name="nOffset">  The offset. </param>
        /// <param name="nCount">   Number of. </param>
        ///
        /// <returns>   The total number of read. </returns>
        public int Read(byte[] buffer, int nOffset, int nCount)
        {
            // The wire order is Version (8), WParam, LParam, DataSize (4 each), then Res (44), for
            // 64 bytes in total, equal to LEN. This is not the declaration order of the
            // properties.
            int nStart = nOffset;
            int nRead = nStart;
            int nEnd = nRead + nCount;

            for (int i = 0; i < 5; i++)
            {
                byte[] data = null;
                switch (i)
                {
                    case 0:
                        data = this.Version;
                        break;
                    case 1:
                        data = BitConverter.GetBytes(this.WParam);
                        break;
                    case 2:
                        data = BitConverter.GetBytes(this.LParam);
                        break;
                    case 3:
                        data = BitConverter.GetBytes(this.DataSize);
                        break;
                    case 4:
                        data = this.Res;
                        break;
                }
                
                // Stops at the first field that does not fit. Returns the bytes written counted
                // from nOffset.
                if (nRead + data.Length > nEnd)
                    break;

                Array.Copy(data, 0, buffer, nRead, data.Length);
                nRead += data.Length;
            }

            return nRead - nStart;
        }

        /// <summary>   Writes. </summary>
        ///
        /// <param name="value">    The source bytes. </param>
        public void Write(byte[] value)
        {
            // Parses from the start of value in the same order Read writes. Parsing stops at the
            // first field the remaining bytes cannot cover, and unparsed fields keep their earlier
            // values.
            int t_offset = 0;
            int t_end = value.Length;
            byte[] t_buffer = null;
            int t_nRead = 0;
            for (int i = 0; i < 6; i++)
            {
                switch (i)
                {
                    case 0:
                        t_nRead = Version.Length;
                        break;
                    case 1:
                    case 2:
                    case 3:
                        t_nRead = sizeof(uint);
                        break;
                    case 4:
                        t_nRead = Res.Length;
                        break;
                }

                if (t_offset + t_nRead > t_end)
                    break;

                // The scratch buffer grows from 8 to 44 bytes across iterations. The uint fields
                // read only its first 4 bytes.
                if (t_buffer == null)
                {
                    t_buffer = new byte[t_nRead];
                }
                else if (t_buffer.Length < t_nRead)
                {
                    Array.Resize(ref t_buffer, t_nRead);
                }

                Array.Copy(value, t_offset, t_buffer, 0, t_nRead);
                t_offset += t_nRead;

                switch (i)
                {
                    case 0:
                        Array.Copy(t_buffer, 0, this.Version, 0, t_nRead);
                        break;
                    case 1:
                        // The byte order follows BitConverter and the host, matching Read.
                        this.WParam = BitConverter.ToUInt32(t_buffer, 0);
                        break;
                    case 2:
                        this.LParam = BitConverter.ToUInt32(t_buffer, 0);
                        break;
                    case 3:
                        this.DataSize = BitConverter.ToUInt32(t_buffer, 0);
                        break;
                    case 4:
                        Array.Copy(t_buffer, 0, this.Res, 0, t_nRead);
                        break;
                }
            }
        }
    }
    /// <summary>   Information about the file transfer header 2. </summary>
    [Serializable]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class FileTransferHeader2 : FileTransferHeader
    {
        /// <summary>   The length. </summary>
        public new const int LEN = (FileTransferHeader.LEN + 4);
        /// <summary>   Gets or sets the dummy reserved bytes. </summary>
        ///
        /// <value> The dummy reserved bytes. </value>
        public byte[] DummyRes { get; set; } = new byte[4];

        /// <summary>   Default constructor. </summary>
        public FileTransferHeader2() : base()
        {
            Array.Clear(DummyRes, 0, DummyRes.Length);
        }
    }

}
