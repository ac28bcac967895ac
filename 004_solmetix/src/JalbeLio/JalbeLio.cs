/*
 * Holds fixed network settings for session sockets: connect, send and receive timeouts, server
 * endpoint parameters, and a static table of per-TLV-type socket options. SrsParamBase and
 * SrsParamRelay carry a host and port, and the IsLAN flag tells a direct endpoint from a relayed
 * one. TlvSocketInfoTable lists one TlvSocketInfo per TLV type with its buffer size,
 * header-keeping and callback-receiver flags and default receive size. The types here only carry
 * data; none of them opens or configures a socket.
 */
using System;
using System.Collections.Generic;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Windows;
using solmetix.Utilities;
using System.Text.Json.Nodes;

namespace solmetix.JalbeLio
{
    /// <summary>
    /// Shared timeout constants; the names mark the unit as seconds, so convert them before handing
    /// them to any API that counts in milliseconds.
    /// </summary>
    public class SocketDef
    {
        public const int ConnTimeoutSec = 5;
        public const int SendTimeoutSec = 60;
        public const int RecvTimeoutSec = 60;
    }

    public class SrsParamBase
    {
        public string Host { get; set; } = string.Empty;
        public ushort Port { get; set; }

        /// <summary>
        /// Base endpoints report true and SrsParamRelay overrides it to false, so callers can
        /// branch on IsLAN without testing the runtime type.
        /// </summary>
        public virtual bool IsLAN => true;
    }

    public class SrsParamRelay : SrsParamBase
    {
        /// <summary>
        /// Defaults to an empty string rather than null, so the key can be read without a null
        /// check when no relay key was set.
        /// </summary>
        public string RelayKey { get; set; } = string.Empty;
        public bool BackendAsRelay { get; set; }

        public override bool IsLAN => false;
    }

    public class TlvSocketInfo
    {
        public JalbeLio.TLV_TYPE Type;
        public uint SocketBufferSize;
        public bool KeepHeader;
        public bool CallbackReceiver;
        public int DefaultReceiveDataSize;

        /// <summary>
        /// The buffer size enum is stored as its uint value, so later code reads a plain number
        /// rather than the enum member.
        /// </summary>
        public TlvSocketInfo(JalbeLio.TLV_TYPE tlvType, SOCKET_BUFFER_SIZE socketBufferSize, bool keepHeader, bool cbReceiver, int defaultReceiveDataSize)
        {
            Type = tlvType;
            SocketBufferSize = (uint)socketBufferSize;
            KeepHeader = keepHeader;
            CallbackReceiver = cbReceiver;
            DefaultReceiveDataSize = defaultReceiveDataSize;
        }
    }

    public static class TlvSocketInfoTable
    {
        /// <summary>
        /// Fourteen entries, one per listed TLV type. VIDEO1 and CLIPBOARD2 are the only ones with
        /// the video buffer size, and DATA_S2C is the only one that keeps its header. VOICE is the
        /// only one with CallbackReceiver set and with a positive default receive size, 1024.
        /// </summary>
        public static List<TlvSocketInfo> Table = new List<TlvSocketInfo>
        {
            new TlvSocketInfo(JalbeLio.TLV_TYPE.IRISMSG,         SOCKET_BUFFER_SIZE.BUFFER_SIZE_DEFAULT,       false, false,    0),
            new TlvSocketInfo(JalbeLio.TLV_TYPE.CONTROL,         SOCKET_BUFFER_SIZE.BUFFER_SIZE_DEFAULT,       false, false,    0),
            new TlvSocketInfo(JalbeLio.TLV_TYPE.VIDEO1,          SOCKET_BUFFER_SIZE.BUFFER_SIZE_VIDEO,         false, false,   -1),
            new TlvSocketInfo(JalbeLio.TLV_TYPE.AUDIO,           SOCKET_BUFFER_SIZE.BUFFER_SIZE_DEFAULT,       false, false,   -1),
            new TlvSocketInfo(JalbeLio.TLV_TYPE.CMD_C2S,         SOCKET_BUFFER_SIZE.BUFFER_SIZE_DEFAULT,       false, false,    0),
            new TlvSocketInfo(JalbeLio.TLV_TYPE.CMD_S2C,         SOCKET_BUFFER_SIZE.BUFFER_SIZE_DEFAULT,       false, false,   -1),
            new TlvSocketInfo(JalbeLio.TLV_TYPE.DATA_C2S,        SOCKET_BUFFER_SIZE.BUFFER_SIZE_DEFAULT,       false, false,    0),
            new TlvSocketInfo(JalbeLio.TLV_TYPE.DATA_S2C,        SOCKET_BUFFER_SIZE.BUFFER_SIZE_DEFAULT,       true,  false,   -1),
            new TlvSocketInfo(JalbeLio.TLV_TYPE.FILE,            SOCKET_BUFFER_SIZE.BUFFER_SIZE_DEFAULT,       false, false,   -1),
            new TlvSocketInfo(JalbeLio.TLV_TYPE.MIC,             SOCKET_BUFFER_SIZE.BUFFER_SIZE_DEFAULT,       false, false,   -1),
            new TlvSocketInfo(JalbeLio.TLV_TYPE.VOICE,           SOCKET_BUFFER_SIZE.BUFFER_SIZE_DEFAULT,       false, true,  1024),
            new TlvSocketInfo(JalbeLio.TLV_TYPE.STYLUS,          SOCKET_BUFFER_SIZE.BUFFER_SIZE_DEFAULT,       false, false,   0),
            new TlvSocketInfo(JalbeLio.TLV_TYPE.AUDIO2,          SOCKET_BUFFER_SIZE.BUFFER_SIZE_DEFAULT,       false, false,   -1),
            new TlvSocketInfo(JalbeLio.TLV_TYPE.CLIPBOARD2,      SOCKET_BUFFER_SIZE.BUFFER_SIZE_VIDEO,         false, false,   -1),
        };
    }
}
