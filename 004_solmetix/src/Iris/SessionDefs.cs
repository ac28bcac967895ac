/*
 * A uint [Flags] set of session kinds, one bit each from 0x01 to 0x100, so Remote with Chat is
 * 0x09; Unknown is bit 30, 0x40000000.
 */
using System;

namespace solmetix.Iris
{
    [Flags]
    public enum SessionDefs : uint
    {
        Remote = 0x00000001,
        FileTransfer = 0x00000002,
        Cmpt = 0x00000004,
        Chat = 0x00000008,
        BgActions = 0x00000010,
        Sample = 0x00000020,
        Dashboard = 0x00000040,
        Ssh = 0x00000080,
        WebView = 0x00000100,

        // from ECConfig.cs
        Unknown = 1 << 30,

    }
}
