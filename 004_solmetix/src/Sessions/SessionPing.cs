/*
 * Groups small session-level types: ping counters with their default constants, video performance
 * records and the byte layout of a TCP packet header. VideoPerformanceFrameInfo and
 * TcpPacketHeader move fields to and from byte arrays one at a time with BitConverter, so
 * multi-byte values use the machine's byte order. A short buffer stops the transfer at the first
 * field that does not fit. In both types Write fills the object from the buffer, and in
 * TcpPacketHeader Read copies the object into the buffer.
 */
using System;
using System.Runtime.InteropServices;
using System.Timers;
using solmetix.Log;
using solmetix.JalbeLio;
using static solmetix.Iris.IRIS;
using static solmetix.Log.CLogger;

namespace solmetix.Sessions;

public class SessionPing {
    public const int PING_SEND_TIMESPAN = 1000;
    public const int PING_FRT_DEF = 360000;
    public const int PING_BPS_DEF = 30000; /* 30 kbytes */
    public const int PING_FPS_DEF = 10; /* video stream should be over 10fps */
    public const int PING_3GOPTIMIZE_SIGNATURE = 0x4C4B;
    public const int PING_TIMEOUT_MAX = 15;

    public uint PingTime { get; set; }
    public uint Latency { get; set; }
    public uint Counter { get; set; }
    public uint Timeout { get; set; }

    public SessionPing() {
    }

    /// <summary>
    /// With no access modifier this is private, so only code inside SessionPing can zero the four
    /// counters.
    /// </summary>
    void Reset() {
        PingTime = 0;
        Latency = 0;
        Counter = 0;
        Timeout = 0;
    }
}

/// <summary>
/// Single-bit masks for bits 0 to 2, the same positions described on VideoLogFlag, so they can be
/// combined with OR.
/// </summary>
public class VIDEO_PERFORMANCE_FLAG {
    public const byte RTT = 1 << 0;
    public const byte SRC = 1 << 1;
    public const byte SRS = 1 << 2;
}

public class VideoPerformanceLogInfo {
    public uint ActiveID;
    public int rtt;
    public long Duration;
    //from onVideoStreamDone
    public uint CacheFrameNum;
    public uint FrameSize;
    //FrameLatency
    public uint EncodedTime;
    public uint FilterTime;
    public uint CaptureTime;
    public long EncodeStartTime;
    //ACK
    public uint RecvAckTime;
    //localtime
    public long DecodeTime;
    //from ACK, will not change in the same session
    public byte VideoLogFlag; // bit.0: from RTT_ACK, bit.1: from LATENCY, bit.2 from SRS (default)
}

public class VideoPerformanceFrameInfo {
    // from client
    public uint timestamp;
    // to ACK (when freezing)
    public uint CacheFrameNum;
    public uint FrameSize;
    //FrameLatency
    public uint EncodedTime;
    public uint FilterTime;
    public uint CaptureTime;

    /// <summary>
    /// Reads six uint fields in order, each Marshal.SizeOf(uint) = 4 bytes, 24 in total. With
    /// nCount 10, timestamp and CacheFrameNum take 8 bytes; FrameSize would need bytes 8 to 11, so
    /// the loop stops and the last four fields keep their old values.
    /// </summary>
    public void Write(byte[] buffer, int nOffset, int nCount) {
        int start = nOffset;
        int end = start + nCount;
        int byteCount = 0;
        byte[] tmp_buf = null;
        for (int i = 0; i < 6; i++) {
            switch (i) {
                case 0: byteCount = Marshal.SizeOf(timestamp.GetType()); break;
                case 1: byteCount = Marshal.SizeOf(CacheFrameNum.GetType()); break;
                case 2: byteCount = Marshal.SizeOf(FrameSize.GetType()); break;
                case 3: byteCount = Marshal.SizeOf(EncodedTime.GetType()); break;
                case 4: byteCount = Marshal.SizeOf(FilterTime.GetType()); break;
                case 5: byteCount = Marshal.SizeOf(CaptureTime.GetType()); break;

            }
            // The bound uses nCount only, so buffer must really hold nOffset + nCount bytes or
            // Array.Copy throws.
            if ((start + byteCount) > end) break;
            tmp_buf = new byte[byteCount];
            Array.Copy(buffer, start, tmp_buf, 0, byteCount);
            start += byteCount;
            switch (i) {
                case 0: timestamp = BitConverter.ToUInt32(tmp_buf, 0); break;
                case 1:
                    // Reads all 4 copied bytes, and the offset moves by 4.
                    CacheFrameNum = BitConverter.ToUInt32(tmp_buf, 0); break;
                case 2: FrameSize = BitConverter.ToUInt32(tmp_buf, 0); break;
                case 3: EncodedTime = BitConverter.ToUInt32(tmp_buf, 0); break;
                case 4: FilterTime = BitConverter.ToUInt32(tmp_buf, 0); break;
                case 5: CaptureTime = BitConverter.ToUInt32(tmp_buf, 0); break;
            }
        }
    }
}

public class JsonPktFiledDef {
    public const string JSON_PKT_FILED_CMD = "cmd";
    public const string JSON_PKT_FILED_OWNER = "owner";
}

/// <summary>
/// With Pack 1, packetType sits at byte 0 and a 4-byte value at bytes 1 to 4, so Marshal.SizeOf
/// reports 5. connectionType and packetLen share that storage, so assigning either one changes
/// both.
/// </summary>
[StructLayout(LayoutKind.Explicit, Pack = 1)]
public struct TcpPacketHeader {

    [FieldOffset(0)] public byte packetType;
    [FieldOffset(1)] public uint connectionType;
    [FieldOffset(1)] public uint packetLen; //overlaped!

    public TcpPacketHeader() {
        packetType = 0;
        connectionType = 0;
        packetLen = 0;
    }

    public byte[] ToBytes() {
        var data = new byte[Marshal.SizeOf(typeof(TcpPacketHeader))];
        // GCHandle.Alloc receives a boxed copy of the struct and pins it, so its address stays
        // fixed during Marshal.Copy; the handle is freed in finally.
        var gch = GCHandle.Alloc(this, GCHandleType.Pinned);
        try {
            Marshal.Copy(gch.AddrOfPinnedObject(), data, 0, data.Length);
            return data;
        } finally {
            gch.Free();
        }
    }

    /// <summary>
    /// Reads only the first 5 bytes from index 0. A shorter array makes Marshal.Copy throw, and the
    /// unmanaged block is still released.
    /// </summary>
    public static TcpPacketHeader FromBytes(byte[] bytes) {
        int len = Marshal.SizeOf(typeof(TcpPacketHeader));
        IntPtr ptr = Marshal.AllocHGlobal(len);
        try {
            Marshal.Copy(bytes, 0, ptr, len);
            return Marshal.PtrToStructure<TcpPacketHeader>(ptr);
        } finally {
            //must
            Marshal.FreeHGlobal(ptr);
        }
    }

    /// <summary>
    /// Copies packetType and then the 4 bytes of connectionType into buffer. It returns the bytes
    /// written: 5 when nCount is 5 or more, 1 when it is 1 to 4, and 0 when it is 0.
    /// </summary>
    public int Read(byte[] buffer, int nOffset, int nCount) {
        int start = nOffset;
        var count = start;
        int end = nOffset + nCount;

        byte[] tmp_buf = null;
        for (int i = 0; i < (UInt32)2; i++) {
            switch (i) {
                case 0: tmp_buf = new byte[] { packetType}; break;
                case 1: tmp_buf = BitConverter.GetBytes(connectionType); break;
            }
            if ((count + tmp_buf.Length) > end) break;
            Array.Copy(tmp_buf, 0, buffer, count, tmp_buf.Length);
            count += tmp_buf.Length;
        }
        return (count - start);
    }

    /// <summary>
    /// Takes one byte for packetType, then four for the shared connectionType and packetLen
    /// storage. With nCount under 5, the uint part is left unchanged.
    /// </summary>
    public void Write(byte[] buffer, int nOffset, int nCount) {
        int start = nOffset;
        int end = start + nCount;
        int byteCount = 0;
        byte[] tmp_buf = null;
        for (int i = 0; i < (UInt32)2; i++) {
            switch (i) {
                case 0: byteCount = 1; break;
                case 1: byteCount = 4; break;
            }
            if ((start + byteCount) > end) break;
            tmp_buf = new byte[byteCount];
            Array.Copy(buffer, start, tmp_buf, 0, byteCount);
            start += byteCount;
            switch (i) {
                case 0: packetType = tmp_buf[0]; break;
                case 1: connectionType = BitConverter.ToUInt32(tmp_buf, 0);
                    packetLen = BitConverter.ToUInt32(tmp_buf, 0); break;
            }
        }
    }
}
