/*
 * Defines the constants of the IRIS wire protocol and a set of fixed-size message classes that
 * turn their fields into big-endian bytes and back by overriding Stream. HDR holds the 4-byte
 * type/size header. Each message class derives from it, directly or through FOR_PROBE, and adds
 * its own SIZE to the virtual Length to give the full wire size. The Stream directions are
 * reversed from the usual sense: Read copies the object's fields out into the caller's buffer, and
 * Write parses the caller's buffer into the fields. A derived Read or Write always calls the base
 * version first, so header bytes come before probe bytes, which come before extended bytes, and
 * the derived class starts its own fields at offset plus base.Length. PROBE and AUTH override only
 * Read, so their Write parses just the header.
 */
using System;
using System.IO;
using System.IO.Pipes;
using System.Security.Principal;
using System.Diagnostics;
using System.ServiceProcess;
using System.Windows;
using System.Linq;
using System.Text;
using System.Net.Http;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Text.Json;
using System.Windows.Controls;

namespace solmetix.Iris
{
    /// <summary>
    /// Holds only constants and one nested enum, grouped by the protocol field they are used in; it
    /// has no instance state.
    /// </summary>
    public class IRIS
    {
        /// 底层通讯协议定义

        public const int MAX_DEV_NAME_SIZE = 31;
        /// <summary>
        /// Buffer sizes in bytes for the SPID account and password strings. They are used as plain
        /// limits and none of the message classes below reads them.
        /// </summary>
        public const int STR_SPID_ACCOUNT_LENGTH = 256;
        public const int STR_SPID_PWD_LENGTH = 64;
        public const int MAX_AUTH_JSON_SIZE = 1535;

        /// <summary>
        /// Packs four ASCII characters into one uint, with '$' in the highest byte and '[' in the
        /// lowest. Written big-endian like every other field here, the bytes therefore appear in
        /// the order $ &gt; z [. The value is computed at compile time.
        /// </summary>
        public const uint SIGNATURE = (uint)'$' << 24 | (uint)'>' << 16 | (uint)'z' << 8 | (uint)'[';
        public const ushort SIGNATURE_ABW = 0x4c4b;

        //probe支持的特性位
        public const uint FEAT_MUST_REMOTEDESKTOP = 0x00000000;
        /// <summary>
        /// START and IRIC share the value 1, and END and PLUGIN share the value 2, so the range of
        /// must bits runs from 1 to 2. FEAT_MUST_REMOTEDESKTOP is 0, which means no must bit is
        /// set.
        /// </summary>
        public const uint FEAT_MUST_START = 0x00000001;
        public const uint FEAT_MUST_IRIC = 0x00000001;
        public const uint FEAT_MUST_PLUGIN = 0x00000002;
        public const uint FEAT_MUST_END = 0x00000002;

        /// <summary>
        /// Bits 0 to 17 below are each a single independent flag and can be combined with OR into
        /// one uint.
        /// </summary>
        public const uint FEAT_OPT_FLOW_CTRL = 0x00000001; ////需要该特性，否则多次消息发送会失败
        public const uint FEAT_OPT_CLI_AV_SYNC = 0x00000002;
        public const uint FEAT_OPT_UNICODE_KEY = 0x00000004; //键盘发送方式采用发送unicode码，所有字符类型都可发送
        public const uint FEAT_OPT_WAN_TRANS = 0x00000008; //可使用广域网方式进行数据传输，从16.10.0.11开始支持，iOS上支持
        public const uint FEAT_OPT_COMMAND_CHANNEL = 0x00000010; //双通道之MS更新，旧版rdp只有一个command通道
        public const uint FEAT_OPT_DATA_CHANNEL = 0x00000020; //双通道之MS更新，旧版rdp只有一个command通道
        public const uint FEAT_OPT_PLUGIN = 0x00000040; //支持SRV侧自动更新
        public const uint FEAT_OPT_DUAL_THREAD_ENCODE = 0x00000080; //双线程编码
        public const uint FEAT_OPT_VIDEO_SYNC_OVERLAP = 0x00000100; //支持overlap方式发送同步帧
        public const uint FEAT_OPT_CLIPBOARD = 0x00000200; //支持剪贴板，17.10.0.1版本开始支持
        public const uint FEAT_OPT_SMALL_SCREEN = 0x00000400; //非退化模式支持的, 大屏滑动看小屏解决方案, 17.10.0.1版本开始支持 
        public const uint FEAT_OPT_SW_CAPTOR_ENCODER = 0x00000800; //可以强制使用软件编码
        public const uint FEAT_OPT_GROUP_AUTH = 0x00001000; //群控授权，属于扩展auth报文
        public const uint FEAT_OPT_LOWER_BANDWIDTH = 0x00002000; //更加省带宽的一些实现
        public const uint FEAT_OPT_FILE_TRANSFER = 0x00004000; //文件传输支持
        public const uint FEAT_OPT_DATA_CHANNEL_ACK = 0x00008000; //RDP命令通道交互确认机制，创建文件等指令执行时序同步所必需的策略。
        public const uint FEAT_OPT_REQ_PERM_EXT = 0x00010000; //本地请求授权-扩展宝典，版本23开始
        public const uint FEAT_OPT_DYNAMIC_RESOLUTION = 0x00020000; //动态分辨率，版本23（20200618-20200625）开始；20230217修正版本号从16.8.5.2,跳变为23.0.3.2

        /// <summary>
        /// Bit 21 is written as an int shift; 1 &lt;&lt; 21 is positive, so the uint constant needs
        /// no cast.
        /// </summary>
        public const uint FEAT_OPT_FILETRANSFER2 = 1 << 21; //ADR文件传输

        public const uint FEAT_OPT_REMOTEPRINT = 1 << 22; //Remote Print, version 18.6.0.46 since 2023-04-14.

        public const uint FEAT_OPT_CHAT = 1 << 23; // Chat since version 18.10.0.2, 2023-04-26.

        /// <summary>
        /// From here on, bits 24 to 27 are not independent flags. Together they hold a 4-bit
        /// number: BROWSER_FF is 1&lt;&lt;24, BROWSER_IE is 2&lt;&lt;24, and OFFICE_POWERPOINT,
        /// their OR, is 3&lt;&lt;24. A plain AND against FEAT_OPT_BROWSER_IE is therefore also
        /// non-zero for OFFICE_POWERPOINT, LOCK_SCREEN and EXT_DISPLAY, so these values have to be
        /// told apart by comparing the whole field.
        /// </summary>
        public const uint FEAT_OPT_BROWSER_FF = 1 << 24; // Focussed Browser
        public const uint FEAT_OPT_BROWSER_IE = 1 << 25; // Focussed Browser
        public const uint FEAT_OPT_OFFICE_POWERPOINT = 1 << 24 | 1 << 25;
        public const uint FEAT_OPT_MEDIAPLAYER = 1 << 26;
        public const uint FEAT_OPT_BROWSER_DEFAULT = 1 << 24 | 1 << 26; // Focussed Browser
        public const uint FEAT_OPT_LOCK_SCREEN = 1 << 25 | 1 << 26;

        /// <summary>
        /// Sets all three low bits of the field, giving 7&lt;&lt;24, the same number as
        /// PLUGIN_ID_EXT_DISPLAY. The (uint) casts do not change the result, because each shift
        /// stays below bit 31.
        /// </summary>
        public const uint FEAT_OPT_EXT_DISPLAY = (uint)1 << 24 | (uint)1 << 25 | (uint)1 << 26; //IRIS 18.5.0.16 extended display support
        /// <summary>
        /// 8&lt;&lt;24 is the first value that uses bit 27 of the field. It overlaps none of the
        /// values 1 to 7 above but is contained in every value below it.
        /// </summary>
        public const uint FEAT_OPT_ANNOTATION = (uint)1 << 27; // Annotation

        /// <summary>
        /// Field values 9 (8|1) and 10 (8|2), matching PLUGIN_ID_EXT2_DISPLAY and
        /// PLUGIN_ID_FILEHOUND.
        /// </summary>
        public const uint FEAT_OPT_EXT2_DISPLAY = (uint)1 << 27 | (uint)1 << 24; //IRIS 18.5.0.16 extended2 display support
        public const uint FEAT_OPT_FILEHOUND = (uint)1 << 27 | (uint)1 << 25; //IRIS dash filehound

        /// <summary>
        /// Field value 11 (8|2|1), the same as PLUGIN_ID_CAMERA.
        /// </summary>
        public const uint FEAT_OPT_CAMERA = (uint)1 << 27 | (uint)1 << 25 | (uint)1 << 24; //IRIS Camera

        /// <summary>
        /// Field values 12 (8|4) and 13 (8|4|1). PLUGIN_ID_PRESENTER is also 12, but
        /// PLUGIN_ID_POLYVISION is 14, so the two numberings are no longer equal from here on.
        /// </summary>
        public const uint FEAT_OPT_PRESENTER = (uint)1 << 27 | (uint)1 << 26; //IRIS Presenter
        public const uint FEAT_OPT_POLYVISION = (uint)1 << 27 | (uint)1 << 26 | (uint)1 << 24; //IRIS Polyvision

        /// <summary>
        /// Field values 14 and 15; 15 is the largest number the 4-bit field can hold.
        /// </summary>
        public const uint FEAT_OPT_ANNOTATION_IAP = (uint)1 << 27 | (uint)1 << 26 | (uint)1 << 25; //IRIS Annotation with Activity Panel
        public const uint FEAT_OPT_ANNOTATION2 = (uint)1 << 27 | (uint)1 << 26 | (uint)1 << 25 | (uint)1 << 24; // Annotation v2

        /// <summary>
        /// Masks bits 24 to 31, which covers the 4-bit field plus the four bits above it. ANDing
        /// serv_feat-style words with it isolates the field before a comparison.
        /// </summary>
        public const uint FEAT_OPT_END = 0xFF000000; //! > 最大可能的功能点选项, 用来作边界判断的


        ///! 授权应答中feather option可选支持的特性位
        public const uint AUTH_OPT_BEST_RESOLUTION = 0x00000001;
        /// <summary>
        /// The AUTH_OPT and AUTHACK_OPT sets both start at bit 0, so the same number means
        /// different things depending on which field it was read from.
        /// </summary>
        public const uint AUTH_OPT_SECURED_STRING = 0x00000002;
        public const uint AUTH_OPT_XXXX = 0x00000004; //! 预留特性, not used
        public const uint AUTH_OPT_SMALL_SCREEN_EX = 0x00000008;
        /// <summary>
        /// The first four AUTHACK_OPT values carry the same numbers, 1, 2, 4 and 8, as FOR_AUTH_RES
        /// below.
        /// </summary>
        public const uint AUTHACK_OPT_XF_ENC_CONTROL = 0x00000001;
        public const uint AUTHACK_OPT_XF_ENC_VIDEO = 0x00000002;
        public const uint AUTHACK_OPT_XF_ENC_AUDIO = 0x00000004;
        public const uint AUTHACK_OPT_2AFRAME_1PACKET = 0x00000008;
        public const uint AUTHACK_OPT_BASELINE_PROFILE = 0x00000010;


        /// <summary>
        /// These mirror the control, video, audio and 2aframe AUTHACK_OPT bits one for one, so a
        /// value that has been checked against one set reads the same against the other.
        /// </summary>
        public const uint FOR_AUTH_RES_CONTROL_ENCRYPT = 0x00000001;
        public const uint FOR_AUTH_RES_VIDEO_ENCRYPT = 0x00000002;
        public const uint FOR_AUTH_RES_AUDIO_ENCRYPT = 0x00000004;
        public const uint FOR_AUTH_RES_2AFRAME_1PACKET = 0x00000008;


        //插件id只占8位
        public const byte PLUGIN_ID_REMOTEDESKTOP = 0;
        /// <summary>
        /// Sequential byte values from 0, so they also index the 256-bit plugin_bitmap. For IDs 1
        /// to 12 the number equals the value held in FEAT_OPT bits 24 to 27. From 13 on the
        /// numberings differ: ADAPTIVE_BW, SDK and ANNOTATION_VIEWONLY have no FEAT_OPT value, and
        /// ANNOTATION_IAP is 16 here but 14 in its FEAT_OPT constant.
        /// </summary>
        public const byte PLUGIN_ID_BROWSER_FF = 1;
        public const byte PLUGIN_ID_BROWSER_IE = 2;
        public const byte PLUGIN_ID_OFFICE_POWERPOINT = 3;
        public const byte PLUGIN_ID_MEDIAPLAYER = 4;
        public const byte PLUGIN_ID_BROWSER_DEFAULT = 5;
        public const byte PLUGIN_ID_LOCK_SCREEN = 6;
        public const byte PLUGIN_ID_EXT_DISPLAY = 7; //extended display
        public const byte PLUGIN_ID_ANNOTATION = 8;
        public const byte PLUGIN_ID_EXT2_DISPLAY = 9; //extended2 display
        public const byte PLUGIN_ID_FILEHOUND = 10;
        public const byte PLUGIN_ID_CAMERA = 11;
        public const byte PLUGIN_ID_PRESENTER = 12;
        public const byte PLUGIN_ID_ADAPTIVE_BW = 13;
        public const byte PLUGIN_ID_POLYVISION = 14;
        public const byte PLUGIN_ID_SDK = 15;
        public const byte PLUGIN_ID_ANNOTATION_IAP = 16;
        public const byte PLUGIN_ID_ANNOTATION2 = 17;
        public const byte PLUGIN_ID_ANNOTATION_VIEWONLY = 18;

        /// 服务端通过request应答携带的json串
        public const uint IRIS_JSON_AUTH_USB_OPT_V1 = 0x00000001; // v1 usb获取同意授权弹框占满屏幕
        public const uint IRIS_JSON_AUTH_USB_OPT_V2 = 0x00000002; // v2 usb获取同意授权弹框占半屏

        /// <summary>
        /// Banner flags are single bits from 0x01 to 0x08 and may be combined in one value.
        /// </summary>
        public const uint IRIS_JSON_AUTH_BANNER_TRIAL_TEAM = 0x01; // accont in team trail mode
        public const uint IRIS_JSON_AUTH_BANNER_ALLOW_CLOSE_BANNER = 0x02; // Let user close the bottom banner
        public const uint IRIS_JSON_AUTH_BANNER_POPUP_NOTIFICATION = 0x04; // show the dialog message on RTO if open_option is not 0
        public const uint IRIS_JSON_AUTH_BANNER_NOTIFICATION = 0x08; // notify banner message if open option is not 0

        //probe 应答携带的请求密码类型
        public const uint REQPWD_NONE = 0x00000000;
        /// <summary>
        /// Each password type is one bit and REQPWD_NONE is 0, so a probe reply can ask for several
        /// kinds at once. The bits are tested with AND, not with equality.
        /// </summary>
        public const uint REQPWD_SPID = 0x00000001;
        public const uint REQPWD_SYSTEM = 0x00000002;
        public const uint REQPWD_SECURITY = 0x00000004;
        public const uint REQPWD_SYSTEM_OSC = 0x00000008;
        public const uint REQPWD_V3STREAMER = 0x00000010; // v3 rdsserver 的请求类型暂设为 1<<4
        public const uint REQPWD_V3_AUTH_JSON = 0x00000020; // v3 rdsserver json_auth http session
        public const uint REQPWD_AUTH_NO_PWD = 0x00000040; // v3.6.8需求, 无密码输入框, 直接验证
        /// <summary>
        /// Both names have the value 0x80. The bit alone cannot say which one applies; that depends
        /// on the connector version, as the two comments state.
        /// </summary>
        public const uint REQPWD_RDP_PASSIVE = 0x00000080; //Connector version < 18.12.0 被动受程序连接的授权模式
        public const uint REQPWD_CONNECTOR_PASSIVE = 0x00000080; //Connector version >= 18.12.0 被动受程序连接的授权模式
        public const uint REQPWD_OSC_BACKGROUND_SESSIONS = 0x00000100; //Connector version >= 18.3.0 scurity encoder

        //payload结构体中插件bitmap大小，以bit为单位
        public const byte PLUGIN_ID_SIZE_IN_BIT = 8;

        //inband Clipboard define
        public const uint CLIPBOARD_TYPE_TEXT = (uint)0x00000001; //Plain text format
        public const uint CLIPBOARD_TYPE_RTF = (uint)0x00000002; //Rich text format
        public const uint CLIPBOARD_TYPE_TIFF = (uint)0x00000004; //Tagged Image File Format (TIFF)
        public const uint CLIPBOARD_TYPE_BITMAP = (uint)0x00000008; //Bitmap
        public const uint CLIPBOARD_TYPE_HTML = (uint)0x00000010; //Hyper Text Markup Language (HTML)
        public const uint CLIPBOARD_TYPE_PDF = (uint)0x00000020; //Portable Document Format (PDF)
        public const uint CLIPBOARD_TYPE_PNG = (uint)0x00000040; //Porable Network Graphics(PNG),  [outside modified 512 to 64]
        public const uint CLIPBOARD_TYPE_MIME = (uint)0x00000080; //MIME (MultiPurpose Internet Mail Extensions), [outside modified 64 to 128]
        public const uint CLIPBOARD_TYPE_RAW = (uint)0x00000100; //RAW binary data
        public const uint CLIPBOARD_TYPE_DIB = (uint)0x00000200;

        //!该兼容性由RDP的6.2及其以下版本的服务端下发给客户端，用于标识什么能力项，大于6.2的客户端可以忽略该能力项；
        public const byte IRIS_CAPABILITY_NONE = 0x00000000;
        public const byte IRIS_CAPABILITY_SSL_LAN = 0x00000001;
        public const byte IRIS_CAPABILITY_PASSCODE = 0x00000002;
        public const byte IRIS_CAPABILITY_XDISPLAY_V2 = 0x00000004;
        public const byte IRIS_CAPABILITY_SOS_REBOOT = 0x00000008;
        public const byte IRIS_CAPABILITY_SOS_SWITCH_USER = 0x00000010;
        public const byte IRIS_CAPABILITY_EXT_UUID = 0x00000020;

        //premium relay是否开启标志
        public const ushort PREMIUM_RELAY_NONE = 0x00000000;
        /// <summary>
        /// A two-state switch held in a ushort: 0 is off and 1 is on.
        /// </summary>
        public const ushort PREMIUM_RELAY_ENABLED = 0x00000001;

        //quic协议开关配置，用于标识RDP资源是否自动升级该协议传输
        public const ushort QUIC_DISABLE = 0x0000;
        /// <summary>
        /// QUIC_DISABLE 0 and QUIC_ENABLE_MS14 1 are compared as whole values, not as bit masks.
        /// </summary>
        public const ushort QUIC_ENABLE_MS14 = 0x0001;

        //!auth中clientinfo的类型，用来区分是UDID，还是BundleId
        public const uint CLIENT_INFO_UDID = 0x00000000;
        public const uint CLIENT_INFO_BUNDLEID = 0x00000001;
        public const uint CLIENT_INFO_APPVERSION = 0x00000002;
        public const uint CLIENT_INFO_DEVICEID = 0x00000003;
        public const uint CLIENT_INFO_UPSELLINFO = 0x00000004;
        public const uint CLIENT_INFO_USERACCOUNT = 0x00000005;
        public const uint CLIENT_INFO_OEMID = 0x00000006;
        public const uint CLIENT_INFO_EXTRAID = 0x00000007;
        public const uint CLIENT_INFO_SPID = 0x00000008;

        // 授权应答响应
        public const byte ACK_AUTH_ACCEPT = 0x00; //接受授权
        public const byte ACK_AUTH_REJECT = 0x01; //用户拒绝授权
        public const byte ACK_AUTH_BUSY = 0x02; //设备忙
        public const byte ACK_AUTH_FEAT_NOT_SUPPORT = 0x03; //AUTH 中指定的 must 特性不支持
        public const byte ACK_AUTH_PLUGIN_NOT_REQUIREMENT = 0x04; //AUTH 中指定的插件不需要
        public const byte ACK_AUTH_CAMERA_NONE = 0x05; //camera没有取到，正常处理 ///不再发，兼容老的connector
        public const byte ACK_AUTH_CAMERA_USED = 0x06; //camera被抢了，正常处理 ///不再发，兼容老的connector
        public const byte ACK_AUTH_PLUGIN_NOT_SUPPORT_WIN = 0x07; //插件不支持win平台
        public const byte ACK_AUTH_PLUGIN_NOT_SUPPORT_MAC = 0x08; //插件不支持mac平台
        public const byte ACK_AUTH_USER_CANCEL = 0x09; //用户取消授权（Connector新增）
        public const byte ACK_AUTH_USER_TIMEOUT = 0x0a; //操作授权超时（Connector新增）
        public const byte ACK_AUTH_MAXJOINERS = 0x0b; //授权会话达到最大话配置之和（Connector新增）
        public const byte ACK_AUTH_WRONG_OSC = 0x0c; //错误的OSC码（Connector新增）
        public const byte ACK_AUTH_WRONG_PSC = 0x0d; //错误的PSC码（Connector新增）
        public const byte ACK_AUTH_SRFBUSY = 0x0e; //会话被其他人占用
        public const byte ACK_AUTH_WAIT_ELEVATE = 0x0f; //操作员已被重定向至Safe Desktop，请等待用户授权
        public const byte ACK_AUTH_WAIT_PERMISSION = 0x10; //请耐心等候用户授权
        public const byte ACK_AUTH_ELEVATE_FAIL_OSC = 0x11; //支持服务升级用户授权失败：因输入OSC码错误
        public const byte ACK_AUTH_ELEVATE_FAIL_DISPLAYNAME = 0x12; //支持服务升级用户授权失败：因输入 display name 错误
        public const byte ACK_AUTH_REJECT_CHAT_PRELOGIN = 0x13; //v18.12.0以前Connector, SOS 时候检测到启用了Chat特性拒绝授权请求
        public const byte ACK_AUTH_REJECT_NULL_PASSWORD = 0x14;
        /// <summary>
        /// 0x80 begins the high range of auth reply codes; the 0x81 to 0x85 values that follow
        /// continue it.
        /// </summary>
        public const byte ACK_AUTH_XDISPLAY_NO_EXTRA_DISPLAY_PORT = 0x80;

        // 额外的授权应答响应
        public const byte ACK_AUTH_XDISPLAY_NOW_WIN7 = 0x81;
        public const byte ACK_AUTH_XDISPLAY_NOW_VIRTUAL_DRIVER = 0x82; /* 微软虚拟驱动屏幕 */
        public const byte ACK_AUTH_IAP_PLUGIN_REJECT = 0x83; // active支持的iap插件不支持，显示非active版本的invite
        public const byte ACK_AUTH_IAP_PLUGIN_FEAT_NOT_WORK_NOW = 0x84; // 因当时机器运行状态原因导致启动iap失败，此请求状态与Bultin Annotation一致
        public const byte ACK_AUTH_IAP_PLUGIN_NOT_REQUIREMENT = 0x85; // iap插件没有请求

        //Auth 中passcode验证结果
        public const byte ACK_AUTH_PASSCODE_AUTHFAIL = 0x91;
        /// <summary>
        /// 0xFF is the highest byte value and is set apart from every other code.
        /// </summary>
        public const byte ACK_AUTH_UNKNOWN = 0xFF;


        /// <summary>
        /// No values are given, so members number from NONE = 0 up to SSH_CONCURRENT_REACH_LIMIT =
        /// 7 in the order they are written; inserting a member shifts every later number.
        /// </summary>
        public enum REMOTE_AUTH_ACK_JSON_ERROR
        {
            NONE,
            PERFORMANCE_PACK_INCOMPATIBLE,
            XSERVER_INCOMPATIBLE,
            SUPPORT_SESSION_NO_PERMISSION,
            PASSWORD_EXPIRED,
            PASSWORD_INVALID,
            LOCKED_ACCOUNT,
            SSH_CONCURRENT_REACH_LIMIT,
        };


        //for NETWORK_DEV type
        public const ushort NETDEV_TYPE_LAN = 0;
        /// <summary>
        /// Sequential values 0 to 2, stored in EXTENDED_PAYLOAD.netdev_type and written as a
        /// big-endian ushort.
        /// </summary>
        public const ushort NETDEV_TYPE_WLAN = 1;
        public const ushort NETDEV_TYPE_WWAN = 2;

        /// <summary>
        /// Every token shares the upper three bytes 0x123456 and differs only in the low byte, so
        /// the low byte alone tells which kind of frame it is.
        /// </summary>
        public const uint VIDEO_TOKEN_NORMAL = 0x12345600; //正常帧
        public const uint VIDEO_TOKEN_INITIAL = 0x12345601; // ConnectAck 之后的第一帧
        public const uint VIDEO_TOKEN_SCALE = 0x12345610; // CMD_SNAPSHOT_SCALE_BEG  和 CMD_SNAPSHOT_SCALE_END 之间的帧都带有这个标记
        public const uint VIDEO_TOKEN_SHARP = 0x12345611; // CMD_SNAPSHOT_SCALE_END 带有这个标记
        public const uint VIDEO_TOKEN_SMOOTH_SCALE_1_5 = 0x12345612; // CMD_SNAPSHOT_SCALE_BEG  和 CMD_SNAPSHOT_SCALE_END 之间的帧都带有这个标记
        public const uint VIDEO_TOKEN_SMOOTH_SCALE_2_0 = 0x12345613; // CMD_SNAPSHOT_SCALE_END 带有这个标记
        public const uint VIDEO_TOKEN_SWITCH = 0x12345622; // CMD_STOP_CAPTURE和CMD_START_CAPTURE之间的帧都带有这个标记

        //packet flow token
        public const uint TIMESPAN_IDLE_CHECK = 0x1388;
    }

    /// <summary>
    /// Has no members of its own, only nested types that give names to the lparam and wparam values
    /// of client requests.
    /// </summary>
    public class ClientRequest
    {
        public class LParam
        {
            /// <summary>
            /// Implicitly numbered 0 to 3 in the order written, so the order is part of the values.
            /// </summary>
            public enum Annotation
            {
                SwitchPen,
                SwitchPenClearAll,
                SwitchLaserPointer,
                Leave,
            };

            /// <summary>
            /// Start is 0 and Stop is 1.
            /// </summary>
            public enum SessionRecordingState
            {
                Start, Stop
            };

            /// <summary>
            /// Each lock has its own Off bit and On bit, all powers of two, so one value can
            /// address several locks at once. For example, CapslockOn|NumlockOff is 2|4 = 6.
            /// </summary>
            [Flags]
            public enum SyncKeyboardLock
            {
                CapslockOff = 1,
                CapslockOn = 2,
                NumlockOff = 4,
                NumlockOn = 8,
                ScrolllockOff = 16,
                ScrolllockOn = 32
            }

            /// <summary>
            /// What a NET_MSG_KEYPRESS_RES carries (its wparam): the other version's names for the
            /// client requests of the same job.
            /// </summary>
            public enum ParamIndex : uint
            {
                /// <summary>
                /// Both members take their numbers from IRISCommand.REQUEST_TYPE at compile time,
                /// so they always stay equal to those request types; the underlying type is uint to
                /// match them.
                /// </summary>
                AdboeAVLock = IRISCommand.REQUEST_TYPE.CLIENT_REQ_TYPE_LOCK_INPUT,
                SyncKeyboardLock = IRISCommand.REQUEST_TYPE.CLIENT_REQ_TYPE_SYNC_KEYBOARD_LOCK,
            }
        }

        public class WParam
        {
            /// <summary>
            /// wparam of CMD_DESKTOP_TYPE_FILE_STATUS. The values come from the host and are not in
            /// the tree: the callers' names in their order.
            /// </summary>
            public enum DESKTOP_FILE_STATUS_WPARAM
            {
                /// <summary>
                /// FORMAT_SUPPORT is 0 and FORMAT_DEVICE_CHANGE is 1 by order alone, so reordering
                /// them changes the numbers they match.
                /// </summary>
                FORMAT_SUPPORT,
                FORMAT_DEVICE_CHANGE,
            };
        }
    }

    /// <summary>
    /// The 4-byte header shared by every message. Read turns type and size into big-endian bytes,
    /// Write parses them back, and each derived message calls these first before handling its own
    /// fields.
    /// </summary>
    public class HDR : Stream
    {
        /// <summary>
        /// Two ushorts, type and size, make four bytes. Derived classes hide SIZE with their own
        /// body size, but HDR.Length still returns this 4.
        /// </summary>
        public const int SIZE = 4;
        /// <summary>
        /// Written to the wire first, as a big-endian ushort.
        /// </summary>
        public ushort type;
        /// <summary>
        /// Written second, right after type.
        /// </summary>
        public ushort size;

        /// <summary>
        /// Only the Position property reads or writes this; Read and Write never move it.
        /// </summary>
        private long m_nPosition;

        protected long m_nInternalStartPos, m_nInternalPos, m_nInternalEndPos;

        /// <summary>
        /// type and size start at their default of 0, so a fresh header serializes as four zero
        /// bytes.
        /// </summary>
        public HDR()
        {
            m_nPosition = 0;
        }

        /// <summary>
        /// Virtual, so a derived class adds its own body size on top. For example, FOR_PROBE
        /// returns 4 + 76 = 80, and EXTENDED_PAYLOAD returns 80 + 56 = 136.
        /// </summary>
        public override long Length
        {
            get { return SIZE; }
        }

        /// <summary>
        /// Clamps every assignment into 0 to Length-1. Because Length is virtual, the upper bound
        /// follows the derived class. For example, setting 10 on an HDR gives 3, and setting -5
        /// gives 0.
        /// </summary>
        public override long Position
        {
            get { return m_nPosition; }
            set
            {
                if (value < 0)
                {
                    m_nPosition = 0;
                }
                else if (value >= Length)
                {
                    m_nPosition = Length - 1;
                }
                else
                {
                    m_nPosition = value;
                }
            }
        }

        public override bool CanSeek
        {
            get { return false; }
        }

        /// <summary>
        /// Both directions are supported: Read serializes the fields into a buffer and Write parses
        /// a buffer into the fields.
        /// </summary>
        public override bool CanRead
        {
            get { return true; }
        }

        public override bool CanWrite
        {
            get { return true; }
        }

        /// <summary>
        /// Serializes type and then size, each as two big-endian bytes, into buffer starting at
        /// offset. With type 0x0102 and size 0x0010 it writes 01 02 00 10 and returns 4. With count
        /// 3, only type fits, so it returns 2.
        /// </summary>
        public override int Read(byte[] buffer, int offset, int count)
        {
            int start = offset, pos = start, end = pos + count;
            byte[] tmp = null;

            for (int i = 0; i < 2; i++)
            {
                switch (i)
                {
                    case 0:
                        tmp = BitConverter.GetBytes(type);
                        break;
                    case 1:
                        tmp = BitConverter.GetBytes(size);
                        break;
                }
                if (tmp != null)
                {
                    // Reversing on a little-endian host gives network byte order on any host,
                    // since BitConverter follows the host's order.
                    if (BitConverter.IsLittleEndian)
                    {
                        // 如果本地字节序为少字节序(little-endian)，需要转换
                        Array.Reverse(tmp);
                    }
                    // Each field is all or nothing. The loop stops at the first field that does
                    // not fit, so a field is never half written and later fields are skipped.
                    if (pos + tmp.Length > end)
                    {
                        break;
                    }
                    Array.Copy(tmp, 0, buffer, pos, tmp.Length);
                    pos += tmp.Length;
                }
            }

            // The number of bytes actually written: 0, 2 or 4 here. Derived Read methods add this
            // to their starting position.
            return pos - start;
        }

        /// <summary>
        /// Parses two big-endian ushorts from buffer at offset into type and size. For example,
        /// bytes 00 05 00 2C give type 5 and size 44. If count is below 4, the field that does not
        /// fit keeps its earlier value.
        /// </summary>
        public override void Write(byte[] buffer, int offset, int count)
        {
            int start = offset, pos = offset, end = pos + count, tmp;
            byte[] buff = new byte[2];

            for (int i = 0; i < 2; i++)
            {
                tmp = pos + 2;
                if (tmp > start)
                {
                    if (tmp > end)
                    {
                        break;
                    }
                    // The two bytes are copied out first and then reversed, so the caller's buffer
                    // is never changed by the byte swap.
                    Array.Copy(buffer, pos, buff, 0, 2);
                    pos += 2;
                    if (BitConverter.IsLittleEndian)
                    {
                        // 如果本地字节序为少字节序(little-endian)，需要转换
                        Array.Reverse(buff);
                    }
                    switch (i)
                    {
                        case 0:
                            type = BitConverter.ToUInt16(buff, 0);
                            break;
                        case 1:
                            size = BitConverter.ToUInt16(buff, 0);
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// The wire size is fixed by the field layout, so changing the length is refused with an
        /// exception.
        /// </summary>
        public override void SetLength(long nLength)
        {
            throw new NotSupportedException("This method is not supported on a fix-size stream.");
        }

        /// <summary>
        /// Every origin goes through the clamping Position setter. With End, an offset of 0 lands
        /// on the last byte (Length-1). The method always returns 0, not the new position.
        /// </summary>
        public override long Seek(long offset, SeekOrigin origin)
        {
            switch (origin)
            {
                case SeekOrigin.Begin:
                    this.Position = offset;
                    break;
                case SeekOrigin.Current:
                    this.Position = this.Position + offset;
                    break;
                case SeekOrigin.End:
                    this.Position = this.Length - offset - 1;
                    break;
            }
            return 0L;
        }

        /// <summary>
        /// There is nothing to flush: all data lives in the fields and is copied only when Read or
        /// Write is called.
        /// </summary>
        public override void Flush()
        {
        }
    }

    /// <summary>
    /// Adds 56 bytes after the full FOR_PROBE layout, giving 4 header + 76 probe + 56 extended =
    /// 136 bytes on the wire.
    /// </summary>
    public class EXTENDED_PAYLOAD : FOR_PROBE
    {
        /// <summary>
        /// 16 (srv_uid) + 2 (netdev_type) + 6 (phyaddr) + 32 (plugin_bitmap) = 56.
        /// </summary>
        new public const int SIZE = 56;
        public const int UidLen = 16;

        public byte[] srv_uid;
        public ushort netdev_type;
        public byte[] phyaddr;
        /// <summary>
        /// 32 bytes hold 256 bits, one for each value an 8-bit plugin ID can take
        /// (PLUGIN_ID_SIZE_IN_BIT is 8).
        /// </summary>
        public byte[] plugin_bitmap;

        /// <summary>
        /// The arrays are sized to the wire layout. Read and Write copy each array's own Length, so
        /// replacing an array with one of a different size changes the message layout.
        /// </summary>
        public EXTENDED_PAYLOAD()
        {
            srv_uid = new byte[UidLen];
            phyaddr = new byte[6];
            plugin_bitmap = new byte[32];
        }

        /// <summary>
        /// base.Length is FOR_PROBE.Length, 80, so this returns 136.
        /// </summary>
        public override long Length
        {
            get
            {
                return base.Length + SIZE;
            }
        }

        /// <summary>
        /// Writes the header and probe fields through FOR_PROBE.Read first, and then srv_uid,
        /// netdev_type, phyaddr and plugin_bitmap in that order. The return value counts every byte
        /// written, the base part included.
        /// </summary>
        public override int Read(byte[] buffer, int nOffset, int nCount)
        {
            // pos starts just after whatever the base chain wrote, so the extended fields come
            // right after the probe's extended_size.
            int start = nOffset, pos = start + base.Read(buffer, nOffset, nCount), end = pos + nCount;
            byte[] tmp = null;
            for (int i = 0; i < 4; i++)
            {
                switch (i)
                {
                    case 0:
                        tmp = new byte[srv_uid.Length];
                        Array.Copy(srv_uid, 0, tmp, 0, srv_uid.Length);
                        break;
                    case 1:
                        tmp = BitConverter.GetBytes(netdev_type);
                        // netdev_type is the only numeric field in this block, so it is the only
                        // one turned into big-endian; the byte arrays are copied as they are.
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        break;
                    case 2:
                        tmp = new byte[phyaddr.Length];
                        Array.Copy(phyaddr, 0, tmp, 0, phyaddr.Length);
                        break;
                    case 3:
                        tmp = new byte[plugin_bitmap.Length];
                        Array.Copy(plugin_bitmap, 0, tmp, 0, plugin_bitmap.Length);
                        break;
                }
                // A field that would pass the end bound ends the loop, so the fields after it are
                // not written.
                if (pos + tmp.Length > end)
                {
                    break;
                }
                Array.Copy(tmp, 0, buffer, pos, tmp.Length);
                pos += tmp.Length;
            }
            return pos - start;
        }

        /// <summary>
        /// FOR_PROBE.Write parses the header and probe fields first. The extended fields are then
        /// read starting at nOffset + 80.
        /// </summary>
        public override void Write(byte[] buffer, int nOffset, int nCount)
        {
            base.Write(buffer, nOffset, nCount);

            // base.Length is the fixed 80 from FOR_PROBE, not the number of bytes the base parse
            // consumed, so the extended block is always expected at byte 80.
            int pos = (int)(nOffset + base.Length), end = pos + nCount, size = 0;
            byte[] tmp = null;
            for (int i = 0; i < 4; i++)
            {
                switch (i)
                {
                    case 0:
                        size = srv_uid.Length;
                        break;
                    case 1:
                        size = 2;
                        break;
                    case 2:
                        size = phyaddr.Length;
                        break;
                    case 3:
                        size = plugin_bitmap.Length;
                        break;
                }
                // Stops at the first field that does not fit; the fields from there on keep their
                // current contents.
                if (pos + size > end)
                {
                    break;
                }
                tmp = new byte[size];
                Array.Copy(buffer, pos, tmp, 0, size);
                pos += size;
                switch (i)
                {
                    case 0:
                        Array.Copy(tmp, 0, srv_uid, 0, size);
                        break;
                    case 1:
                        // netdev_type arrives big-endian and is reversed into host order before
                        // ToUInt16. The arrays need no such step.
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        netdev_type = BitConverter.ToUInt16(tmp, 0);
                        break;
                    case 2:
                        Array.Copy(tmp, 0, phyaddr, 0, size);
                        break;
                    case 3:
                        Array.Copy(tmp, 0, plugin_bitmap, 0, size);
                        break;
                }
            }
        }
    }


    /// <summary>
    /// Probe reply body: 76 bytes after the 4-byte header, 80 in all. EXTENDED_PAYLOAD builds on
    /// this exact layout.
    /// </summary>
    public class FOR_PROBE : HDR
    {
        /// <summary>
        /// 4 (serv_feat) + 2 (dev_id) + 1 (feat_flag) + 1 (res1) + 64 (servername) + 4
        /// (extended_size) = 76.
        /// </summary>
        new public const int SIZE = 76;
        public const int servernameLen = 64;

        public uint serv_feat;
        public ushort dev_id;
        public byte feat_flag;
        public byte[] res1;
        public byte[] servername;
        public uint extended_size; // new added on Client ver2_0_30

        /// <summary>
        /// res1 and servername are given their wire lengths here, and Read and Write rely on those
        /// lengths.
        /// </summary>
        public FOR_PROBE()
        {
            res1 = new byte[1];
            servername = new byte[servernameLen];
        }

        public override long Length { get { return base.Length + SIZE; } }

        /// <summary>
        /// Writes the header first, then serv_feat, dev_id, feat_flag, res1, servername and
        /// extended_size in that order. The numeric fields are written big-endian.
        /// </summary>
        public override int Read(byte[] buffer, int offset, int count)
        {
            int start = offset, pos = start + base.Read(buffer, offset, count), end = pos + count;
            byte[] tmp = null;
            for (int i = 0; i < 6; i++)
            {
                switch (i)
                {
                    case 0:
                        tmp = BitConverter.GetBytes(serv_feat);
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        break;
                    case 1:
                        tmp = BitConverter.GetBytes(dev_id);
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        break;
                    case 2:
                        tmp = new byte[1];
                        tmp[0] = feat_flag;
                        break;
                    case 3:
                        // The arrays are used directly and not copied first; Array.Copy below
                        // still copies their bytes into buffer, so the fields are not shared with
                        // the caller.
                        tmp = res1;
                        break;
                    case 4:
                        tmp = servername;
                        break;
                    case 5:
                        tmp = BitConverter.GetBytes(extended_size);
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        break;
                }
                if (pos + tmp.Length > end)
                {
                    break;
                }
                Array.Copy(tmp, 0, buffer, pos, tmp.Length);
                pos += tmp.Length;
            }
            return pos - start;
        }

        /// <summary>
        /// Parses the header through HDR.Write, then reads the six probe fields from offset + 4 in
        /// the same order Read writes them.
        /// </summary>
        public override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
            int pos = (int)(offset + base.Length), end = pos + count, size = 0;
            byte[] tmp = null;
            for (int i = 0; i < 6; i++)
            {
                switch (i)
                {
                    case 0:
                        // sizeof(int) is 4, the same as sizeof(uint), so serv_feat still takes
                        // four bytes.
                        size = sizeof(int);
                        break;
                    case 1:
                        size = sizeof(ushort);
                        break;
                    case 2:
                        size = sizeof(byte);
                        break;
                    case 3:
                        size = res1.Length;
                        break;
                    case 4:
                        size = servername.Length;
                        break;
                    case 5:
                        size = sizeof(uint);
                        break;
                }
                // If a field does not fit, parsing stops and that field and all later ones keep
                // their previous values.
                if (pos + size > end)
                {
                    break;
                }
                tmp = new byte[size];
                Array.Copy(buffer, pos, tmp, 0, size);
                pos += size;
                switch (i)
                {
                    case 0:
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        serv_feat = BitConverter.ToUInt32(tmp, 0);
                        break;
                    case 1:
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        dev_id = BitConverter.ToUInt16(tmp, 0);
                        break;
                    case 2:
                        feat_flag = tmp[0];
                        break;
                    case 3:
                        Array.Copy(tmp, 0, res1, 0, size);
                        break;
                    case 4:
                        Array.Copy(tmp, 0, servername, 0, size);
                        break;
                    case 5:
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        extended_size = BitConverter.ToUInt32(tmp, 0);
                        break;
                }
            }
        }
    }

    /// <summary>
    /// Auth reply body: 40 bytes after the header, 44 in all, with both directions implemented.
    /// </summary>
    public class FOR_AUTH : HDR
    {
        /// <summary>
        /// 1 (accept) + 1 (res1) + 2 (dev_id) + 20 (session_id) + 4 × 4 (serv_feat, serv_ver_ms,
        /// serv_ver_ls, serv_res) = 40.
        /// </summary>
        new private const int SIZE = 40;

        public byte accept;
        public byte[] res1;
        public ushort dev_id;
        public byte[] session_id;
        public uint serv_feat;
        public uint serv_ver_ms;
        public uint serv_ver_ls;
        public uint serv_res;


        /// <summary>
        /// session_id is 20 bytes; Read and Write use its length as the wire width.
        /// </summary>
        public FOR_AUTH()
        {
            res1 = new byte[1];
            session_id = new byte[20];
        }

        public override long Length { get { return base.Length + SIZE; } }

        /// <summary>
        /// Writes the header, then accept, res1, dev_id, session_id, serv_feat, serv_ver_ms,
        /// serv_ver_ls and serv_res. Each multi-byte number is written big-endian.
        /// </summary>
        public override int Read(byte[] buffer, int offset, int count)
        {
            int start = offset, pos = start + base.Read(buffer, offset, count), end = pos + count;
            byte[] tmp = null;
            for (int i = 0; i < 8; i++)
            {
                switch (i)
                {
                    case 0:
                        tmp = new byte[1];
                        tmp[0] = accept;
                        break;
                    case 1:
                        tmp = res1;
                        break;
                    case 2:
                        tmp = BitConverter.GetBytes(dev_id);
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        break;
                    case 3:
                        tmp = session_id;
                        break;
                    case 4:
                        tmp = BitConverter.GetBytes(serv_feat);
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        break;
                    case 5:
                        tmp = BitConverter.GetBytes(serv_ver_ms);
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        break;
                    case 6:
                        tmp = BitConverter.GetBytes(serv_ver_ls);
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        break;
                    case 7:
                        tmp = BitConverter.GetBytes(serv_res);
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        break;
                }
                if (pos + tmp.Length > end)
                {
                    break;
                }
                Array.Copy(tmp, 0, buffer, pos, tmp.Length);
                pos += tmp.Length;
            }

            return pos - start;
        }

        /// <summary>
        /// The mirror of Read: it parses the header through HDR.Write, then the eight fields from
        /// offset + 4, and reverses each number into host order.
        /// </summary>
        public override void Write(byte[] buffer, int offset, int count)
        {
            base.Write(buffer, offset, count);
            int pos = (int)(offset + base.Length), end = pos + count, size = 0, tmp;
            byte[] buff = null;
            for (int i = 0; i < 8; i++)
            {
                switch (i)
                {
                    case 0:
                        size = sizeof(byte);
                        break;
                    case 1:
                        size = res1.Length;
                        break;
                    case 2:
                        size = sizeof(ushort);
                        break;
                    case 3:
                        size = session_id.Length;
                        break;
                    case 4:
                        size = sizeof(uint);
                        break;
                    case 5:
                        size = sizeof(uint);
                        break;
                    case 6:
                        size = sizeof(uint);
                        break;
                    case 7:
                        size = sizeof(uint);
                        break;
                }
                // tmp is the end of this field. A field that would pass the end bound stops the
                // loop, and the fields not reached keep their old values.
                tmp = pos + size;
                if (tmp > offset)
                {
                    if (tmp > end)
                    {
                        break;
                    }
                    buff = new byte[size];
                    Array.Copy(buffer, pos, buff, 0, size);
                    pos += size;
                    switch (i)
                    {
                        case 0:
                            accept = buff[0];
                            break;
                        case 1:
                            Array.Copy(buff, 0, res1, 0, size);
                            break;
                        case 2:
                            if (BitConverter.IsLittleEndian)
                            {
                                // 如果本地字节序为少字节序(little-endian)，需要转换
                                Array.Reverse(buff);
                            }
                            dev_id = BitConverter.ToUInt16(buff, 0);
                            break;
                        case 3:
                            Array.Copy(buff, 0, session_id, 0, size);
                            break;
                        case 4:
                            if (BitConverter.IsLittleEndian)
                            {
                                // 如果本地字节序为少字节序(little-endian)，需要转换
                                Array.Reverse(buff);
                            }
                            serv_feat = BitConverter.ToUInt32(buff, 0);
                            break;
                        case 5:
                            if (BitConverter.IsLittleEndian)
                            {
                                // 如果本地字节序为少字节序(little-endian)，需要转换
                                Array.Reverse(buff);
                            }
                            serv_ver_ms = BitConverter.ToUInt32(buff, 0);
                            break;
                        case 6:
                            if (BitConverter.IsLittleEndian)
                            {
                                // 如果本地字节序为少字节序(little-endian)，需要转换
                                Array.Reverse(buff);
                            }
                            serv_ver_ls = BitConverter.ToUInt32(buff, 0);
                            break;
                        case 7:
                            if (BitConverter.IsLittleEndian)
                            {
                                // 如果本地字节序为少字节序(little-endian)，需要转换
                                Array.Reverse(buff);
                            }
                            serv_res = BitConverter.ToUInt32(buff, 0);
                            break;
                    }
                }
            }
        }
    }

    /// <summary>
    /// Not a Stream and has no Read or Write, so none of its fields take part in the byte layouts
    /// here.
    /// </summary>
    public class FOR_JINGLE_AUTH
    {

        public byte bsrconn;
        public byte bhasauth;
        /// <summary>
        /// Four uints are set up by the constructor.
        /// </summary>
        public uint[] ipad;

        public FOR_JINGLE_AUTH()
        {
            ipad = new uint[4];
        }
    }

    /// <summary>
    /// Probe request body: 4 + 2 + 1 + 1 = 8 bytes after the header, 12 in all. It overrides only
    /// Read, so a Write call parses just the 4-byte header through HDR.
    /// </summary>
    public class PROBE : HDR
    {
        new private const int SIZE = 8;

        public uint version;
        public ushort dev_id;
        public byte feat_flag;
        public byte[] res1;

        public PROBE()
        {
            res1 = new byte[1];
        }

        public override long Length { get { return base.Length + SIZE; } }

        /// <summary>
        /// Writes the header, then version and dev_id as big-endian numbers, then feat_flag and the
        /// one res1 byte.
        /// </summary>
        public override int Read(byte[] buffer, int offset, int count)
        {
            int start = offset, pos = start + base.Read(buffer, offset, count), end = pos + count;
            byte[] tmp = null;
            for (int i = 0; i < 4; i++)
            {
                switch (i)
                {
                    case 0:
                        tmp = BitConverter.GetBytes(version);
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        break;
                    case 1:
                        tmp = BitConverter.GetBytes(dev_id);
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        break;
                    case 2:
                        tmp = new byte[1];
                        tmp[0] = feat_flag;
                        break;
                    case 3:
                        // The copy has the same length as res1, so a longer res1 array would make
                        // the message longer.
                        tmp = new byte[res1.Length];
                        Array.Copy(res1, 0, tmp, 0, res1.Length);
                        break;
                }
                if (pos + tmp.Length > end)
                {
                    break;
                }
                Array.Copy(tmp, 0, buffer, pos, tmp.Length);
                pos += tmp.Length;
            }
            return pos - start;
        }
    }

    /// <summary>
    /// Width and height, both 0 by default. AUTH writes them inline as two big-endian ushorts, w
    /// first.
    /// </summary>
    public class REQ_VIDEO_RES
    {
        public ushort w;
        public ushort h;

        public REQ_VIDEO_RES()
        {
            w = 0;
            h = 0;
        }

    }


    /// <summary>
    /// Auth request body: 196 bytes after the header, 200 in all. Only Read is overridden, so the
    /// class is serialized but not parsed here.
    /// </summary>
    public class AUTH : HDR
    {
        /// <summary>
        /// name is sized MAX_DEV_NAME_SIZE + 1 = 32 and cmdline MAX_CMDLINE_SIZE + 1 = 128.
        /// </summary>
        public const int MAX_DEV_NAME_SIZE = 31;
        public const int MAX_CMDLINE_SIZE = 127;
        /// <summary>
        /// 20 (password) + 2 + 2 (w, h) + 4 (cli_feat_opt) + 4 (cli_feat_must) + 2 (dev_id) + 1
        /// (using_srv_res) + 1 (reserve) + 32 (name) + 128 (cmdline) = 196.
        /// </summary>
        new private const int SIZE = 196;

        public byte[] password;
        /// <summary>
        /// Serialized inline as its two ushorts, not as a separate message. If it is set to null,
        /// Read throws a NullReferenceException.
        /// </summary>
        public REQ_VIDEO_RES req_video_res;
        public uint cli_feat_opt;
        public uint cli_feat_must;
        public ushort dev_id;
        public byte using_srv_res;
        public byte[] reserve;
        public byte[] name;
        public byte[] cmdline;

        /// <summary>
        /// The array sizes set here decide the layout: password 20, reserve 1, name 32 and cmdline
        /// 128 bytes.
        /// </summary>
        public AUTH()
        {
            req_video_res = new REQ_VIDEO_RES();
            password = new byte[20];
            reserve = new byte[1];
            name = new byte[32];
            cmdline = new byte[128];
        }

        public override long Length { get { return base.Length + SIZE; } }

        /// <summary>
        /// Writes the header, then password, w, h, cli_feat_opt, cli_feat_must, dev_id,
        /// using_srv_res, reserve, name and cmdline. Each number is written big-endian, and each
        /// array is copied whole at its current length.
        /// </summary>
        public override int Read(byte[] buffer, int offset, int count)
        {
            int start = offset, pos = start + base.Read(buffer, offset, count), end = pos + count;
            byte[] tmp = null;
            for (int i = 0; i < 10; i++)
            {
                switch (i)
                {
                    case 0:
                        tmp = password;
                        break;
                    case 1:
                        tmp = BitConverter.GetBytes(req_video_res.w);
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        break;
                    case 2:
                        tmp = BitConverter.GetBytes(req_video_res.h);
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        break;
                    case 3:
                        tmp = BitConverter.GetBytes(cli_feat_opt);
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        break;
                    case 4:
                        tmp = BitConverter.GetBytes(cli_feat_must);
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        break;
                    case 5:
                        tmp = BitConverter.GetBytes(dev_id);
                        if (BitConverter.IsLittleEndian)
                        {
                            // 如果本地字节序为少字节序(little-endian)，需要转换
                            Array.Reverse(tmp);
                        }
                        break;
                    case 6:
                        tmp = new byte[1];
                        tmp[0] = using_srv_res;
                        break;
                    case 7:
                        tmp = reserve;
                        break;
                    case 8:
                        tmp = name;
                        break;
                    case 9:
                        tmp = cmdline;
                        break;
                }
                // All or nothing per field. With a short count the message is cut off at a field
                // boundary, and the return value tells how far it got.
                if (pos + tmp.Length > end)
                {
                    break;
                }
                Array.Copy(tmp, 0, buffer, pos, tmp.Length);
                pos += tmp.Length;
            }

            return pos - start;
        }
    }

    /// <summary>
    /// A plain pair of uints with no byte layout of its own; nothing here serializes it.
    /// </summary>
    public class EVENT_PARAM
    {
        public uint wparam;
        public uint lparam;

        public EVENT_PARAM() { }
    }

}
