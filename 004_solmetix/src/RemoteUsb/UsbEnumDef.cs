/*
 * Numeric codes for remote USB redirection: the device classes handled, the JSON command types
 * exchanged and the results those commands return.
 */
using solmetix.Iris;
using solmetix.Sessions;
using System.ServiceProcess;
using solmetix.Common;
using solmetix.Log;
using System.Text.Json;
using System.Windows.Forms;
using System.Web;
using System.Net.Http;
using System.Security.Cryptography;
using solmetix.ViewModel;
using System.Text.Json.Nodes;
using System.ComponentModel.Design.Serialization;
using System.Runtime.CompilerServices;
using System.Security.Policy;
using System.Windows;

namespace solmetix.RemoteUsb
{
    /// <summary>
    /// The values follow the USB base class codes.
    /// </summary>
    public enum USB_DEV_CLASS
    {
        HID = 3,
        PRINTER = 7,
        MASS_STORAGE = 8,
        CARD_READER = 11,
    }

    /// <summary>
    /// Each reply type is the negation of its request; for example, LIST 0x100 gives RETURN_LIST
    /// -256. RETURN shares 0 with UNKNOWN.
    /// </summary>
    public enum USB_JSON_CMD_TYPE
    {
        UNKNOWN = 0,
        RETURN = UNKNOWN,

        PING = 1,
        RETURN_PING = -PING,

        INIT = 2,
        RETURN_INIT = -INIT,

        GET_TYPE = 3,
        RETURN_GET_TYPE = -GET_TYPE,

        LIST = 0x100,
        RETURN_LIST = -LIST,

        STUB_DETACH = 0x101,
        RETURN_STUB_DETACH = -STUB_DETACH,

        VHCI_ATTACH = 0x200,
        RETURN_VHCI_ATTACH = -VHCI_ATTACH,

        VHCI_DETACH = 0x201,
        RETURN_VHCI_DETACH = -VHCI_DETACH,
    }

    /// <summary>
    /// Zero and the positive values are kinds of success and the negative values are errors, so a
    /// result of 0 or more means success.
    /// </summary>
    public enum USB_JSON_CMD_RESULT
    {
        SUCCESS_INITED = 2,
        SUCCESS_ATTACHED = 1,
        SUCCESS = 0,
        ERROR = -1,
        ERROR_TOO_MANY_VHCI = -2,
        ERROR_TOO_MANY_STUB = -3,
        ERROR_TIMEOUT = -4,
        ERROR_OPENED = -5,
        ERROR_NOT_SUPPORT = -6,
        ERROR_NEED_REBOOT = -7,
    }
}
