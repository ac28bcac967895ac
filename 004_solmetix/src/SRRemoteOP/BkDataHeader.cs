using System;
using System.Runtime.InteropServices;
using solmetix.Common;

namespace solmetix.SRRemoteOP
{
    /// <summary>
    /// Header sent before every message on the tool-session socket: message type and subtype, then the
    /// lengths of the JSON payload and of the additional data that follow it. Both payloads may be 0.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct BkDataHeader
    {
        public ToolSessionMsgType Type;
        public ToolSessionMsgSubType SubType;
        public Int64 PayloadJsonLen;
        public UInt64 PayloadDataLen;
    }
}
