/*
 * Describes one remote USB device attach attempt (Srs platform and identity strings, the device's
 * vendor, product, revision, class and descriptor counts, and the attach result) and flattens it
 * into a comma-separated key=value line under the remote USB report type code. Objects can be
 * built empty and filled through setters, or filled at once by the full constructor. PackReport
 * reads only the properties, so both paths give the same output for the same values.
 */
using System.Web;

namespace solmetix.Sessions.Kibana
{
    public class RemoteUsbReport : IKibanaReport
    {
        public KIBANA_OS SrsPlatform { get; set; }
        public uint VenderId { get; set; }
        public uint ProductId { get; set; }
        public uint UsbRevision { get; set; }
        public uint UsbVersion { get; set; }
        public uint UsbClass { get; set; }
        public uint UsbSubClass { get; set; }
        public int Protocol { get; set; }
        public int InterfaceCount { get; set; }
        public int ConfigureCount { get; set; }
        public string SrsId { get; set; } = string.Empty;
        public string SrsVersion { get; set; } = string.Empty;
        public string SrsOSVersion { get; set; } = string.Empty;
        public int AttachResult { get; set; }

        /// <summary>
        /// Leaves numeric fields at 0, SrsPlatform at its default enum value and the strings empty.
        /// </summary>
        public RemoteUsbReport()
        {

        }

        public RemoteUsbReport(
            KIBANA_OS srsPlatform,
            string srsId,
            string srsVersion,
            string srsOSVersion,
            uint venderId,
            uint productId,
            uint usbRevision,
            uint usbVersion,
            uint usbClass,
            uint usbSubClass,
            int protocol,
            int interfaceCount,
            int configureCount,
            int attachResult)
        {
            SrsPlatform = srsPlatform;
            SrsId = srsId;
            SrsVersion = srsVersion;
            SrsOSVersion = srsOSVersion;
            VenderId = venderId;
            ProductId = productId;
            UsbRevision = usbRevision;
            UsbVersion = usbVersion;
            UsbClass = usbClass;
            UsbSubClass = usbSubClass;
            Protocol = protocol;
            InterfaceCount = interfaceCount;
            ConfigureCount = configureCount;
            AttachResult = attachResult;
        }

        public string PackReport(bool dbg = false)
        {
            if (dbg)
            {
                // The string fields are joined with + rather than interpolation; a null string
                // concatenates as nothing, giving e.g. sid=,sv=...
                return
                $"t={(int)KIBANA_REPORT_TYPE.REMOTE_USB_REPORT}," +
                $"sp={(int)SrsPlatform}," +
                "sid=" + SrsId + ",sv=" + SrsVersion + ",so=" + SrsOSVersion + ",tv=2.0," +
                $"vid={VenderId:X8}," +
                $"pid={ProductId:X8}," +
                $"rev={UsbRevision}," +
                $"uve={UsbVersion}," +
                $"bcl={UsbClass}," +
                $"scl={UsbSubClass}," +
                $"pro={Protocol}," +
                $"ndi={InterfaceCount}," +
                $"ndc={ConfigureCount}," +
                $"ec={AttachResult}";
            }
            else
            {
                // Same layout as the debug branch except that the three Srs strings pass through
                // HttpUtility.UrlEncode, which returns null for null input, so those again append
                // as empty.
                return
                $"t={(int)KIBANA_REPORT_TYPE.REMOTE_USB_REPORT}," +
                $"sp={(int)SrsPlatform}," +
                "sid=" + HttpUtility.UrlEncode(SrsId) + ",sv=" + HttpUtility.UrlEncode(SrsVersion) + ",so=" + HttpUtility.UrlEncode(SrsOSVersion) + ",tv=2.0," +
                $"vid={VenderId:X8}," +
                $"pid={ProductId:X8}," +
                $"rev={UsbRevision}," +
                $"uve={UsbVersion}," +
                $"bcl={UsbClass}," +
                $"scl={UsbSubClass}," +
                $"pro={Protocol}," +
                $"ndi={InterfaceCount}," +
                $"ndc={ConfigureCount}," +
                $"ec={AttachResult}";
            }
        }
    }
}
