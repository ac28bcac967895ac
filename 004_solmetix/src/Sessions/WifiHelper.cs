using System;
using System.Runtime.InteropServices;

namespace solmetix.Sessions
{
    /// <summary>
    /// Reads the signal quality (0-100) of the Wi-Fi connection in use through the Native Wifi API.
    /// False when there is no connected Wi-Fi interface or no such API.
    /// </summary>
    public class WifiHelper
    {
        private const uint WLAN_CLIENT_VERSION = 2;
        private const int WLAN_INTF_OPCODE_CURRENT_CONNECTION = 7;
        private const int WLAN_INTERFACE_STATE_CONNECTED = 1;
        private const int WLAN_INTERFACE_INFO_SIZE = 532;           // GUID, WCHAR[256], state
        private const int OFFSET_SIGNAL_QUALITY = 576;              // in WLAN_CONNECTION_ATTRIBUTES

        [DllImport("wlanapi.dll")]
        private static extern uint WlanOpenHandle(uint dwClientVersion, IntPtr pReserved, out uint pdwNegotiatedVersion, out IntPtr phClientHandle);

        [DllImport("wlanapi.dll")]
        private static extern uint WlanCloseHandle(IntPtr hClientHandle, IntPtr pReserved);

        [DllImport("wlanapi.dll")]
        private static extern uint WlanEnumInterfaces(IntPtr hClientHandle, IntPtr pReserved, out IntPtr ppInterfaceList);

        [DllImport("wlanapi.dll")]
        private static extern uint WlanQueryInterface(IntPtr hClientHandle, ref Guid pInterfaceGuid, int opCode, IntPtr pReserved,
            out uint pdwDataSize, out IntPtr ppData, IntPtr pWlanOpcodeValueType);

        [DllImport("wlanapi.dll")]
        private static extern void WlanFreeMemory(IntPtr pMemory);

        private readonly Action<string> _cbLog;

        public WifiHelper(Action<string> cbLog)
        {
            _cbLog = cbLog;
        }

        public bool GetWifiSignalQuality(ref int rssi)
        {
            IntPtr client = IntPtr.Zero;
            IntPtr list = IntPtr.Zero;
            try
            {
                if (WlanOpenHandle(WLAN_CLIENT_VERSION, IntPtr.Zero, out _, out client) != 0)
                    return false;
                if (WlanEnumInterfaces(client, IntPtr.Zero, out list) != 0)
                    return false;

                int count = Marshal.ReadInt32(list);
                for (int i = 0; i < count; i++)
                {
                    IntPtr info = new IntPtr(list.ToInt64() + 8 + i * WLAN_INTERFACE_INFO_SIZE);
                    if (Marshal.ReadInt32(info, WLAN_INTERFACE_INFO_SIZE - 4) != WLAN_INTERFACE_STATE_CONNECTED)
                        continue;

                    Guid guid = Marshal.PtrToStructure<Guid>(info);
                    if (WlanQueryInterface(client, ref guid, WLAN_INTF_OPCODE_CURRENT_CONNECTION, IntPtr.Zero, out _, out IntPtr data, IntPtr.Zero) != 0)
                        continue;
                    rssi = Marshal.ReadInt32(data, OFFSET_SIGNAL_QUALITY);
                    WlanFreeMemory(data);
                    return true;
                }
                return false;
            }
            catch (Exception e) when (e is DllNotFoundException || e is EntryPointNotFoundException)
            {
                _cbLog?.Invoke("[wifi] no Native Wifi API");
                return false;
            }
            finally
            {
                if (list != IntPtr.Zero)
                    WlanFreeMemory(list);
                if (client != IntPtr.Zero)
                    WlanCloseHandle(client, IntPtr.Zero);
            }
        }
    }
}
