using System;
using System.Linq;
using System.Text;
using solmetix.Utilities;
using System.Runtime.InteropServices;

namespace solmetix.SrDataCh
{
    /// <summary>   Information about the data packet header in extended. </summary>
    public struct DataPacketHeaderEx
    {
        /// <summary>   The check sum. </summary>
        public byte     CheckSum;
        /// <summary>   Identifier for the plugin. </summary>
        public UInt16   PluginID;
        /// <summary>   The fmt. </summary>
        public byte     FMT;
        /// <summary>   The transformation. </summary>
        public UInt16   Trans;
        /// <summary>   The timestamp. </summary>
        public UInt32   Timestamp;
        /// <summary>   The total packet. </summary>
        public UInt32   TotalPkt;
        /// <summary>   Zero-based index of the pkt. </summary>
        public UInt32   IndexPkt;
        /// <summary>   The length. </summary>
        public UInt16   Length;
        /// <summary>   The reserve. </summary>
        public byte     Reserve;
    }

    /// <summary>   Information about the data packet header. </summary>
    [Serializable]
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    public class DataPacketHeader
    {
        /// <summary>   Gets or sets the check sum. </summary>
        ///
        /// <value> The check sum. </value>
        public byte CheckSum { get; set; }
        /// <summary>   Gets or sets identifier for the plugin. </summary>
        ///
        /// <value> Identifier for the plugin. </value>
        public UInt16 PluginID { get; set; }
        /// <summary>   Gets or sets the fmt. </summary>
        ///
        /// <value> The fmt. </value>
        public byte FMT { get; set; }
        /// <summary>   Gets or sets the trans. </summary>
        ///
        /// <value> The trans. </value>
        public UInt16 Trans { get; set; }
        /// <summary>   Gets or sets the timestamp. </summary>
        ///
        /// <value> The timestamp. </value>
        public UInt32 Timestamp { get; set; }
        /// <summary>   Gets or sets the total packet. </summary>
        ///
        /// <value> The total packet. </value>
        public UInt32 TotalPkt { get; set; }
        /// <summary>   Gets or sets the zero-based index of the packet. </summary>
        ///
        /// <value> The index of the packet. </value>
        public UInt32 IndexPkt { get; set; }
        /// <summary>   Gets or sets the length. </summary>
        ///
        /// <value> The length. </value>
        public UInt16 Length { get; set; }
        /// <summary>   Gets or sets the reserve. </summary>
        ///
        /// <value> The reserve. </value>
        public byte Reserve { get; set; }

        /// <summary>   Default constructor. </summary>
        public DataPacketHeader()
        {
        }

        /// <summary>   Constructor. </summary>
        ///
        /// <param name="b">    A DataPacketHeaderEx to process. </param>
        public DataPacketHeader(DataPacketHeaderEx b)
        {
            // Field-by-field copy from the marshalled struct into the property-based header.
            CheckSum = b.CheckSum;
            PluginID = b.PluginID;
            FMT = b.FMT;
            Trans = b.Trans;
            Timestamp = b.Timestamp;
            TotalPkt = b.TotalPkt;
            IndexPkt = b.IndexPkt;
            Length = b.Length;
            Reserve = b.Reserve;
        }
    }

    /// <summary>   Information about the data packet. </summary>
    [Serializable]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class DataPacket
    {
        /// <summary>   The length. </summary>
        public const int LEN = 1460;

        /// <summary>   Gets or sets the header. </summary>
        ///
        /// <value> The header. </value>
        public DataPacketHeader Header { get; set; } = new DataPacketHeader();
        /// <summary>   Gets or sets the information describing the data. </summary>
        ///
        /// <value> Information describing the data. </value>
        public byte[] Data { get; set; } = new byte[LEN - Marshal.SizeOf(typeof(DataPacketHeaderEx))];

        /// <summary>   Writes. </summary>
        ///
        /// <param name="buffer">   The buffer. </param>
        /// <param name="nOffset">  The offset. </param>
        /// <param name="nCount">   Number of. </param>
        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            // The header fields come from the first bytes of the buffer, using the field layout of
            // DataPacketHeaderEx.
            DataPacketHeaderEx t_hd = MemoryOperation.BytesToStruct<DataPacketHeaderEx>(buffer);
            this.Header = new DataPacketHeader(t_hd);

            // The payload starts right after the marshalled header size. For example, with a
            // 24-byte header, bytes 24..1459 go into Data; a shorter buffer fills only its start.
            int headerSize = Marshal.SizeOf(typeof(DataPacketHeaderEx));
            Array.Copy(buffer, headerSize, this.Data, 0, Math.Min(this.Data.Length, nCount - headerSize));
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
            // Returns the number of bytes written, which is counted from nOffset rather than from
            // 0.
            int nStart = nOffset;
            int nRead = nStart;
            int nEnd = nRead + nCount;

            // Fields are emitted in struct order. The loop stops at the first field that does not
            // fit, so a short buffer gets a truncated header and no payload.
            for (int i = 0; i < 10; i++)
            {
                byte[] data = null;
                switch (i)
                {
                    case 0:
                        // CheckSum, FMT and Reserve are widened to 2 bytes. Together with the
                        // natural sizes of the other fields this gives offsets 0, 2, 4, 6, 8, 12,
                        // 16, 20 and 22. That matches the padded struct layout: the header totals
                        // 24 bytes and the payload occupies 1436.
                        data = BitConverter.GetBytes((short)this.Header.CheckSum);
                        break;
                    case 1:
                        data = BitConverter.GetBytes(this.Header.PluginID);
                        break;
                    case 2:
                        data = BitConverter.GetBytes((short)this.Header.FMT);
                        break;
                    case 3:
                        data = BitConverter.GetBytes(this.Header.Trans);
                        break;
                    case 4:
                        // BitConverter uses the machine byte order, so the wire format is
                        // little-endian on x86/x64 hosts.
                        data = BitConverter.GetBytes(this.Header.Timestamp);
                        break;
                    case 5:
                        data = BitConverter.GetBytes(this.Header.TotalPkt);
                        break;
                    case 6:
                        data = BitConverter.GetBytes(this.Header.IndexPkt);
                        break;
                    case 7:
                        data = BitConverter.GetBytes(this.Header.Length);
                        break;
                    case 8:
                        data = BitConverter.GetBytes((short)this.Header.Reserve);
                        break;
                    case 9:
                        // The payload goes last and is written only if all of Data fits in the
                        // remaining space.
                        data = this.Data;
                        break;
                }

                if (nRead + data.Length > nEnd)
                    break;

                Array.Copy(data, 0, buffer, nRead, data.Length);
                nRead += data.Length;
            }

            return nRead - nStart;
        }
    }

    /// <summary>   Information about the otm. </summary>
    [Serializable]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class OTMInfo
    {
        /// <summary>   The length. </summary>
        public const int LEN = 4;
        /// <summary>   Gets or sets source identifier. </summary>
        ///
        /// <value> Source identifier. </value>
        public byte SrcID { get; set; }
        /// <summary>   Gets or sets the reserve. </summary>
        ///
        /// <value> The reserve. </value>
        public byte[] Reserve { get; set; } = new byte[3];
        
        /// <summary>   Writes. </summary>
        ///
        /// <param name="buffer">   The buffer. </param>
        /// <param name="nOffset">  The offset. </param>
        /// <param name="nCount">   Number of. </param>
        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            // Parses SrcID (1 byte) and then the 3 reserved bytes, stopping at the first field the
            // remaining count cannot cover. Any field that is skipped keeps its previous value.
            int t_offset = nOffset;
            int t_end = t_offset + nCount;
            byte[] t_buffer = null;
            int t_nRead = 0;
            for (int i = 0; i < 2; i++)
            {
                switch (i)
                {
                    case 0:
                        t_nRead = sizeof(byte);
                        break;
                    case 1:
                        t_nRead = this.Reserve.Length;
                        break;
                }

                if (t_offset + t_nRead > t_end)
                    break;

                // A single scratch buffer is reused and grown as needed, so it can be longer than
                // the current field. Only t_nRead bytes of it are valid.
                if (t_buffer == null)
                {
                    t_buffer = new byte[t_nRead];
                }
                else if (t_buffer.Length < t_nRead)
                {
                    Array.Resize(ref t_buffer, t_nRead);
                }

                Array.Copy(buffer, t_offset, t_buffer, 0, t_nRead);
                t_offset += t_nRead;

                switch (i)
                {
                    case 0:
                        this.SrcID = t_buffer[0];
                        break;
                    case 1:
                        Array.Copy(t_buffer, 0, this.Reserve, 0, t_nRead);
                        break;
                }
            }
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
            int nStart = nOffset;
            int nRead = nStart;
            int nEnd = nRead + nCount;

            // Emits SrcID and then Reserve. A field that does not fit ends the loop, and the
            // return value counts only the bytes actually written.
            for (int i = 0; i < 2; i++)
            {
                byte[] data = null;
                switch (i)
                {
                    case 0:
                        data = new byte[] { this.SrcID };
                        break;
                    case 1:
                        data = this.Reserve;
                        break;
                }

                if (nRead + data.Length > nEnd)
                    break;

                Array.Copy(data, 0, buffer, nRead, data.Length);
                nRead += data.Length;
            }

            return nRead - nStart;
        }
    }


    /// <summary>   Information about the data packet otm. </summary>
    [Serializable]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class DataPacketOtm
    {
        /// <summary>   Gets or sets a packet. </summary>
        ///
        /// <value> The packet. </value>
        public DataPacket Pkt { get; set; } = new DataPacket();
        /// <summary>   Gets or sets information describing the information. </summary>
        ///
        /// <value> Information describing the information. </value>
        public OTMInfo Info { get; set; } = new OTMInfo();

        /// <summary>   Writes. </summary>
        ///
        /// <param name="buffer">   The buffer. </param>
        /// <param name="nOffset">  The offset. </param>
        /// <param name="nCount">   Number of. </param>
        public void Write(byte[] buffer, int nOffset, int nCount)
        {
            // The first LEN (1460) bytes always go to the packet. Only the bytes past that reach
            // the OTM info, so a buffer of 1460 bytes or less leaves Info at its defaults.
            this.Pkt.Write(buffer, 0, nCount > DataPacket.LEN ? DataPacket.LEN : nCount);
            if (nCount > DataPacket.LEN)
                this.Info.Write(buffer, DataPacket.LEN, nCount - DataPacket.LEN);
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
            // Serialises the packet and the OTM info into fixed-size blocks: 1460 bytes for the
            // packet, then 4 for the info.
            int nStart = nOffset;
            int nRead = nStart;
            int nEnd = nRead + nCount;

            for (int i = 0; i < 2; i++)
            {
                byte[] data = null;
                switch (i)
                {
                    case 0:
                        data = new byte[DataPacket.LEN];
                        // The block is cleared so that any field Pkt.Read skips serialises as
                        // zeros rather than stale bytes.
                        Array.Clear(data, 0, DataPacket.LEN);
                        Pkt.Read(data, 0, (nCount > DataPacket.LEN ? DataPacket.LEN : nCount));
                        break;
                    case 1:
                        // The info block is emitted only when the caller asked for the full 1464
                        // bytes. A shorter count ends the output after the packet.
                        if (nCount >= (DataPacket.LEN + OTMInfo.LEN))
                        {
                            data = new byte[OTMInfo.LEN];
                            Array.Clear(data, 0, OTMInfo.LEN);
                            Info.Read(data, 0, OTMInfo.LEN);
                        }
                        else
                        {
                            data = null;
                        }
                        break;
                }
                // The info block is null when it was skipped, which ends the loop.
                if (data == null || nRead + data.Length > nEnd)
                    break;

                Array.Copy(data, 0, buffer, nRead, data.Length);
                nRead += data.Length;
            }
            return nRead - nStart;
        }

        /// <summary>   Updates the check sum. </summary>
        public void UpdateCheckSum()
        {
            // The checksum is the XOR of the serialised bytes from index 1 up to Header.Length -
            // 1. Byte 0 holds the checksum itself and is excluded, so recomputing does not depend
            // on the previous value. For example, if bytes 1..3 are 0x01, 0x02 and 0x04, the
            // result is 0x07.
            byte checksum = 0;
            byte[] data = ToByteArray(this);

            // If Header.Length is larger than the 1464-byte image, the checksum is set to 0. A
            // Length of 0 or 1 also yields 0.
            if (data != null && this.Pkt.Header.Length <= data.Length)
            {
                for (int i = 1; i < this.Pkt.Header.Length; i++)
                    checksum ^= data[i];
            }

            this.Pkt.Header.CheckSum = checksum;
        }

        /// <summary>   Copies this object. </summary>
        ///
        /// <returns>   A copy of this object. </returns>
        public DataPacketOtm Copy()
        {
            // The copy is a full serialise-and-parse round trip, so the copy shares no arrays with
            // the source. Any state that Read/Write do not cover is not copied.
            return FromByteArray(ToByteArray(this));
        }

        #region ToByteArray, FromByteArray
        /// <summary>   Creates a packet from a byte array. </summary>
        ///
        /// <param name="value">    The value. </param>
        ///
        /// <returns>   The packet read from value. </returns>
        public static DataPacketOtm  FromByteArray(byte[] value)
        {
            DataPacketOtm tmp = new DataPacketOtm();
            // A null input yields a default packet rather than null.
            if (value == null)
                return tmp;

            tmp.Write(value, 0, value.Length);
            return tmp;
        }

        /// <summary>   Converts a data to a byte array. </summary>
        ///
        /// <param name="data"> The packet to convert. </param>
        ///
        /// <returns>   data as a byte[]. </returns>
        public static byte[] ToByteArray(DataPacketOtm data)
        {
            // A null packet yields null, which callers must handle. UpdateCheckSum guards for it.
            if( data == null)
                return null;

            // The image is always 1464 bytes: DataPacket.LEN plus OTMInfo.LEN.
            byte[] tmp = new byte[ (DataPacket.LEN + OTMInfo.LEN) ];
            data.Read(tmp, 0, (DataPacket.LEN + OTMInfo.LEN));
            return tmp;
        }
        #endregion ToByteArray, FromByteArray

    }
}
