using System;
using System.Runtime.InteropServices;

namespace solmetix.JalbeLio
{
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public struct AddrInfo
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public string Host;
        public ushort Port;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public struct ConnSetting
    {
        public CONN_MODE Mode;
        public bool StreamerSide;
        public bool EnableTunnel;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public string RelayKey;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public string WsPath;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public struct ProxyParam
    {
        public bool Enable;
        public AddrInfo ConnInfo;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public string Account;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public string Password;
    }

    /// <summary>
    /// Parameters of a TCP-like connection (LAN, relay, websocket), timeouts in milliseconds.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public class TcpConnParam
    {
        public AddrInfo AddrInfo;
        public uint SendBufferSize;
        public uint ConnTimeoutMs;
        public uint SendTimeoutMs;
        public uint RecvTimeoutMs;
        public bool SSL;
        public bool SSLCheckCert;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public string SSLExtHostName;
        public ConnSetting ConnSetting;
        public ProxyParam ProxySetting;

        public IntPtr GenGlobalPtr()
        {
            IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(this));
            Marshal.StructureToPtr(this, ptr, false);
            return ptr;
        }
    }

    /// <summary>
    /// Parameters of the QUIC connection to the server that pairs the peers.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public class UdpConnServerParam
    {
        public AddrInfo AddrInfo;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public string DeviceKey;
        public uint ConnTimeoutMs;
        public uint IdleTimeoutMs;
        public bool EnableCertificateValidation;

        public IntPtr GenGlobalPtr()
        {
            IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(this));
            Marshal.StructureToPtr(this, ptr, false);
            return ptr;
        }
    }

    /// <summary>
    /// Parameters of the QUIC connection to the peer, once the server connection is up.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public class UdpConnPeerParam
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 256)]
        public string DeviceKey;
        public bool EnableTurn;
        public bool EnableStun;
        public bool EnableDirect;
        public bool ServerSide;
        public bool EnableCertificateValidation;
        public uint IdleTimeoutMs;

        public IntPtr GenGlobalPtr()
        {
            IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(this));
            Marshal.StructureToPtr(this, ptr, false);
            return ptr;
        }
    }

    /// <summary>
    /// Progress of a QUIC connection; Status is negative while connecting or on failure (e.g.
    /// -101 server connecting, -102 server register failure).
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class QuicStatus
    {
        public int Status;
        public uint ServerConnTimeMs;
        public uint PeerRecvConnInfoTimeMs;
        public uint PeerConnTimeMs;
    }

    /// <summary>
    /// The 4-byte header in front of every TLV payload: the type, then the payload length.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class TlvHeader
    {
        public TLV_TYPE Type;
        public ushort Len;
    }
}
