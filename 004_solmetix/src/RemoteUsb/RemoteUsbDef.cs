/*
 * Defines the string constants that name the JSON fields and command values exchanged for remote
 * USB redirection, in two groups. V3_ names cover device lists, attach state and session data, and
 * OP_ names cover request messages with an error code. Several names share a wire string:
 * V3_FIELD_CLASS and V3_FIELD_DEVICE_CLASS are both "class", and V3_FIELD_REQUEST equals
 * OP_FIELD_REQUEST. Hardware ids use three spellings, "hardwareId", "hardware_id" and
 * "hardwareID". JSON keys are case-sensitive, so the constant must match the message being read or
 * built.
 */
using System.Net.Sockets;

namespace solmetix.RemoteUsb
{
    public class RemoteUsbJsonDef
    {
        public const string V3_FIELD_SERVER_KEY = "serv_key";
        public const string V3_FIELD_ATTACHED_LIST = "attached_list";
        public const string V3_FIELD_ATTACHED_UUID = "attachedUUID";
        public const string V3_FIELD_SESSION_NAME = "sessionName";
        public const string V3_FIELD_CMD = "cmd";
        public const string V3_FIELD_HARDWARE_ID = "hardwareId";
        public const string V3_FIELD_DEVICE_MANUFACTURER = "manufacturer";
        public const string V3_FIELD_DEVICE_HARDWARE_ID = "hardware_id";
        public const string V3_FIELD_DEVICE_PRODUCT_NAME = "product_name";
        public const string V3_FIELD_DEVICE_ARRAY = "device_array";
        public const string V3_FIELD_DEVICE_CLASS = "class";
        public const string V3_FIELD_DEVICE_SUPPORT = "support";
        public const string V3_FIELD_SUBCLASS = "subclass";
        public const string V3_FIELD_VENDOR_ID = "vendor_id";
        public const string V3_FIELD_PRODUCT_ID = "product_id";
        public const string V3_FIELD_USB_VERSION = "usb_version";
        public const string V3_FIELD_ATTACHED = "attached";
        public const string V3_FIELD_REQUEST = "request";
        public const string V3_FIELD_CLASS = "class";
        public const string V3_FIELD_DEVICE_VERSION = "device_version";
        public const string V3_FIELD_NUM_CONFIG = "num_configurations";
        public const string V3_FIELD_NUM_INTERFACE = "num_interfaces";
        public const string V3_FIELD_PROTOCOL = "protocol";
        public const string V3_FIELD_ENABLED_ADDED_DEVICE = "enable_user_add_device";

        /// <summary>
        /// Values placed in the cmd field. They are the same strings as the OP_VALUE_REQUEST_
        /// attach, detach, query and data constants, so either set produces identical JSON.
        /// </summary>
        public const string V3_VALUE_CMD_ATTACH = "usbAttach";
        public const string V3_VALUE_CMD_DETACH = "usbDetach";
        public const string V3_VALUE_CMD_QUERY = "query";
        public const string V3_VALUE_CMD_USBDATA = "usbData";

        public const string V3_FIELD_NAME = "name";
        public const string V3_FIELD_SESSION_LOG_ID = "sessionLogId";

        public const string OP_FIELD_REQUEST = "request";
        public const string OP_FIELD_HARDWARE_ID = "hardwareID";
        public const string OP_FIELD_ERROR_CODE = "errorCode";

        public const string OP_VALUE_REQUEST_USB_QUERY = "query";
        public const string OP_VALUE_REQUEST_ATTACH = "usbAttach";
        public const string OP_VALUE_REQUEST_DETACH = "usbDetach";
        public const string OP_VALUE_REQUEST_DATA = "usbData";
    }

    class RemoteUsbDef
    {
    }
}
