/*
 * Defines the numeric codes of a command and control protocol, plus the types that turn single
 * messages into raw bytes and back. Three Stream subclasses each model one fixed 64-byte command
 * record. Their Read lays the public fields out in declaration order into the caller's buffer, and
 * their Write parses the same order back into the fields, both through BitConverter and so in the
 * host's byte order. None of them keeps a position, so every call works on the whole record from
 * its first field. ControlMsg is a 12-byte explicit-layout struct whose byte-level fields overlay
 * its three uint words; it is converted with Marshal copies in ToBytes and FromBytes. Several
 * enums take their numbers from CMD_DESKTOP_TYPE_* constants or from REQUEST_TYPE, so renumbering
 * one changes the other.
 */
using System;
using System.IO;
using System.Text;
using System.Linq;
using System.Runtime.InteropServices;

namespace solmetix.Iris
{
	/// <summary>
	/// Holds only constants and nested enums, with no instance state. The ushort message-type
	/// constants are the numbers that CmdType and IRIS_COMMAND_TYPE alias, so changing one of them
	/// moves the matching enum member too.
	/// </summary>
	public class IRISCommand
	{
		// MsgType
		public const ushort CMD_DESKTOP_TYPE_RTT = 0;
		public const ushort CMD_DESKTOP_TYPE_PING = 1;
		public const ushort CMD_DESKTOP_TYPE_SET_FPS = 2;
		public const ushort CMD_DESKTOP_TYPE_CURSOR_BLENDING = 3;
		public const ushort CMD_DESKTOP_TYPE_GET_CURSOR_BLENDING_CAP = 4;
		public const ushort CMD_DESKTOP_TYPE_CUST_FORCE_CAPBLT = 5;
		public const ushort CMD_DESKTOP_TYPE_CLIENT_INFO = 6;
		public const ushort CMD_DESKTOP_TYPE_CLIENT_DISCONNECT = 7;
		public const ushort CMD_DESKTOP_TYPE_REQ_EXIT = 8;
		public const ushort CMD_DESKTOP_TYPE_CLIPBOARD = 9;
		public const ushort CMD_DESKTOP_TYPE_POINTER_CHANGE_CURSOR = 10;
		public const ushort CMD_DESKTOP_TYPE_BLANK_SCREEN = 11;
		public const ushort CMD_DESKTOP_TYPE_ABW_SEND_BANDWIDTH = 12;
		public const ushort CMD_DESKTOP_TYPE_SEND_ICON_START = 13;
		public const ushort CMD_DESKTOP_TYPE_SEND_ICON_STOP = 14;
		public const ushort CMD_DESKTOP_TYPE_GET_NUM_OF_MONITOR = 15;
		public const ushort CMD_DESKTOP_TYPE_VIRTUAL_KEYBOARD = 16;
		public const ushort CMD_DESKTOP_TYPE_STREAMER_REQUEST = 17;
		public const ushort CMD_DESKTOP_TYPE_SESSION_LOG_ID = 18;
		public const ushort CMD_DESKTOP_TYPE_PLUGIN_HOTSWAP = 21;
		public const ushort CMD_DESKTOP_TYPE_PLUGIN_FEATURESET = 22;
		public const ushort CMD_DESKTOP_TYPE_CLIENT_REQUEST = 23;
		public const ushort CMD_DESKTOP_TYPE_VIRTUAL_KEYBOARD_V2 = 24;
		public const ushort CMD_DESKTOP_TYPE_UAC_STATUS = 25;
		public const ushort CMD_DESKTOP_TYPE_SET_ACTIVE_DISPLAY = 26;
		public const ushort CMD_DESKTOP_TYPE_MICROPHONE_STATUS = 27;
		public const ushort CMD_DESKTOP_TYPE_DEVICE_REDIRECTION = 28;
		public const ushort CMD_DESKTOP_TYPE_AR_EVENT = 29;
		public const ushort CMD_DESKTOP_TYPE_RDP_DISCONNECT = 30;
		public const ushort CMD_DESKTOP_TYPE_PASTE_KEYSTROKE_CONTROL = 31;
		public const ushort CMD_DESKTOP_TYPE_VOICE_CHAT = 32;
		public const ushort CMD_DESKTOP_TYPE_FILE_TRNASFER_CONTROL = 33;
		public const ushort CMD_DESKTOP_TYPE_CLIPBOARD_SYNC_CONTROL = 34;
		public const ushort CMD_DESKTOP_TYPE_CLIPBOARD_SYNC_STATUS = 35;
		public const ushort CMD_DESKTOP_TYPE_LBUTTONUP_RTT = 36;
		public const ushort CMD_DESKTOP_TYPE_REMOTE_CONTROL = 37;
		public const ushort CMD_DESKTOP_TYPE_EMPTY_CLIPBOARD = 38;
		public const ushort CMD_DESKTOP_TYPE_RCAMERA_CONTROL = 39;
		/// <summary>
		/// The numbers jump from 39 to 64 here, and no constant in this list takes 40 to 63.
		/// MSG_TYPE below does use 41.
		/// </summary>
		public const ushort CMD_DESKTOP_TYPE_MORE_CLIENT_CONNECT = 64;
		public const ushort CMD_DESKTOP_TYPE_VIDEO_IDRFRAME_SEND = 65;
		public const ushort CMD_DESKTOP_TYPE_VIDEO_IDRFRAME_SEND_ACK = 66;
		public const ushort CMD_DESKTOP_TYPE_OTM_CLIENT_DISCONNECT = 67;
		public const ushort CMD_DESKTOP_TYPE_OTM_CLIENT_STOP = 68;
		public const ushort CMD_DESKTOP_TYPE_OTM_CLIENT_STOP_ACK = 69;
		public const ushort CMD_DESKTOP_TYPE_OTM_CLIENT_CONTROL = 70;
		public const ushort CMD_DESKTOP_TYPE_FILE_STATUS = 99;
		/// <summary>
		/// FILE_START and FILE_OPEN are both 100, and FILE_CANCEL and FILE_END are both 101. A
		/// switch over msgType therefore cannot list both names of a pair as separate case labels,
		/// because the compiler rejects duplicate case values.
		/// </summary>
		public const ushort CMD_DESKTOP_TYPE_FILE_START = 100;
		public const ushort CMD_DESKTOP_TYPE_FILE_OPEN = 100;
		public const ushort CMD_DESKTOP_TYPE_FILE_CANCEL = 101;
		public const ushort CMD_DESKTOP_TYPE_FILE_END = 101;

		public const ushort CMD_OEM_GAMESTOP = 161;

		/// <summary>
		/// Client Disconnect Reason
		/// </summary>
		public enum CLIENT_DISCONNECT : uint
		{
			DISCONNECT_NONE = 0,
			DISCONNECT_TIMEISUP = 1,
			DISCONNECT_SRC_CLOSE = 2,
			DISCONNECT_FROM_BACKEND = 3,
			DISCONNECT_FROM_UI = 4,
			DISCONNECT_NOTIFY = 5,
			/// <summary>
			/// Not in the tree by number: the callers' names after NOTIFY.
			/// </summary>
			DISCONNECT_CONCURRENT,
			/// <summary>
			/// Unassigned members count on from the previous one: DISCONNECT_CONCURRENT is 6 and
			/// this one is 7. Inserting a member after DISCONNECT_NOTIFY shifts both.
			/// </summary>
			DISCONNECT_FETCH_TIMEOUT
		};
		/// <summary>
		/// CMD_DESKTOP_TYPE_CLIENT_INFO Type
		/// </summary>
		public enum CLIENT_INFO : uint
		{
			CLIENT_INFO_UDID = 0,
			CLIENT_INFO_BUNDLEID = 1,
			CLIENT_INFO_APPVERSION = 2,
			CLIENT_INFO_DEVICEID = 3,
			CLIENT_INFO_UPSELLINFO = 4,
			CLIENT_INFO_USERACCOUNT = 5,
			CLIENT_INFO_OEMID = 6,
			CLIENT_INFO_EXTRAID = 7,
			CLIENT_INFO_SPID = 8,
			CLIENT_INFO_DISPLAYNAME = 9,
			CLIENT_INFO_PUBLIC_IP = 10,
			CLIENT_INFO_TRIAL_TEAM = 11
		}
		/// <summary>
		/// CMD_DESKTOP_TYPE_DEVICE_REDIRECTION Type
		/// </summary>
		public enum DEVICE_REDIRECTION
		{
			WAIT_HB = 0, // 當連線建立且收到 client hb 將初始化此狀態
			WAIT_DRIVER_INIT = 1, // 當server重開機成功連線會初始化此狀態
			DISABLED_BY_ADMIN = 2, // TS8 或 local agent 的 Disable 狀態
			NULL_CLASSTYPE = 4, // USB裝置類別空白時，(IRIS server discontain driver 時)
			/// <summary>
			/// ENABLE_HID, ENABLE_PRINTER and ENABLE_CARD_READER are distinct powers of two and can
			/// be combined with OR; for example, HID plus printer gives 24. The enum has no [Flags]
			/// attribute, so ToString on such a combined value prints the number rather than names.
			/// </summary>
			ENABLE_HID = 8, //client 的USB裝置中有存在HID 類別
			ENABLE_PRINTER = 16,  //client 的USB裝置中有存在Printer  類別
			ENABLE_CARD_READER = 32,  //client 的USB裝置中有存在 Smart Card 類別
			/// <summary>
			/// No state heard yet; -1 sets none of the bits above.
			/// </summary>
			DEVICE_REDIRECTION_UNKNOWN = -1,
			/// <summary>
			/// Not in the tree by number: the caller's name for no status heard yet, as UNKNOWN.
			/// </summary>
			INVALID = DEVICE_REDIRECTION_UNKNOWN,
		}
		/// <summary>
		/// Command types under the names SessionCtrl sends them with; each is the CMD_DESKTOP_TYPE_*
		/// message of the same job: SET_FPS takes the fps, CURSOR_BLENDING 1 or 0 to show or hide
		/// the remote cursor, CLIENT_REQUEST a SrsApp.SRS_APP_UI_CMD (a REQUEST_TYPE) in wparam.
		/// </summary>
		public enum CmdType : ushort
		{
			/// <summary>
			/// Cast to ushort, these members give the msgType numbers 2, 3 and 23.
			/// </summary>
			STREAM_FPS_CHANGED = CMD_DESKTOP_TYPE_SET_FPS,
			STREAM_CURSOR_DISPLAY = CMD_DESKTOP_TYPE_CURSOR_BLENDING,
			STREAM_SRS_APP_INFO = CMD_DESKTOP_TYPE_CLIENT_REQUEST,
		}

		/// <summary>
		/// Serves only as a scope for SRS_APP_UI_CMD.
		/// </summary>
		public class SrsApp
		{
			/// <summary>
			/// wparam of STREAM_SRS_APP_INFO: the client request of the same job, its value in
			/// lparam (ClientRequest.LParam for the recording state).
			/// </summary>
			public enum SRS_APP_UI_CMD : uint
			{
				/// <summary>
				/// Each member takes its number from REQUEST_TYPE, which is declared further down;
				/// constant references in enums may point forward. UI_TERM_MONITOR_CHANGED is 5,
				/// UI_GET_AUTO_LOGIN_SATE is 8 and UI_RECORDING_STATE_UPDATE is 13. Both enums are
				/// uint-based, so casting one to the other keeps the number.
				/// </summary>
				UI_TERM_MONITOR_CHANGED = REQUEST_TYPE.CLIENT_REQ_TYPE_DISPLAY,
				UI_TERM_SESSION_CHANGED = REQUEST_TYPE.CLIENT_REQ_TYPE_SESSION,
				UI_BLANK_SCREEN_CHANGED = REQUEST_TYPE.CLIENT_REQ_TYPE_BLANK_SCREEN,
				UI_LOCK_INPUT_CHANGED = REQUEST_TYPE.CLIENT_REQ_TYPE_LOCK_INPUT,
				UI_GET_AUTO_LOGIN_SATE = REQUEST_TYPE.CLIENT_REQ_TYPE_DO_AUTOLOGIN,
				UI_VIDEO_PROFILE_CHANGED = REQUEST_TYPE.CLIENT_REQ_TYPE_PROFILE,
				UI_RECORDING_STATE_UPDATE = REQUEST_TYPE.CLIENT_REQ_TYPE_INFORM_SESSION_RECORDING,
			}
		}

		/// <summary>
		/// Control-channel commands; the number is not in the tree (the caller's name).
		/// </summary>
		public enum ControlCmdType : uint
		{
			/// <summary>
			/// Implicitly 0, as the first member of an enum with no explicit value.
			/// </summary>
			CTRL_INJECT_KEYEVT,
		}

		/// <summary>
		/// Client states kept in ClientFlags.InSessionStatusFlagObj; the number is not in the tree:
		/// a bit clear of InSessionStatusFlag (from 0) and Flows.InSessionStatus (from 32).
		/// </summary>
		public enum CLIENT_RUNTIME_STATUS_FLAGS : uint
		{
			/// <summary>
			/// 64 is the single bit 1 &lt;&lt; 6, so it can be set in a flag word with OR and
			/// tested with AND.
			/// </summary>
			MIC_IN_USE = 64,
		}

		/// <summary>
		/// Message type of the admin-action command; the number is not in the tree: it takes a
		/// msgType the tree leaves free, after CMD_DESKTOP_TYPE_RCAMERA_CONTROL (39).
		/// </summary>
		public enum MSG_TYPE : ushort
		{
			/// <summary>
			/// Typed as ushort like the CMD_DESKTOP_TYPE_* constants, so it casts straight into
			/// CommandMsg.msgType.
			/// </summary>
			MSG_TYPE_ADMIN_ACTION = 41,
		}

		/// <summary>
		/// Command types by module, under the other version's names: the remote module's command
		/// (the display to take input on, in wparam) is the tree's CMD_DESKTOP_TYPE_SET_ACTIVE_DISPLAY.
		/// </summary>
		public enum IRIS_COMMAND_TYPE : ushort
		{
			/// <summary>
			/// Equals 26, the value of CMD_DESKTOP_TYPE_SET_ACTIVE_DISPLAY.
			/// </summary>
			IRIS_MODULE_REMOTE = CMD_DESKTOP_TYPE_SET_ACTIVE_DISPLAY,
		}

		/// <summary>
		/// Admin actions (wparam of MSG_TYPE_ADMIN_ACTION); the numbers are not in the tree (the
		/// callers' names in their order).
		/// </summary>
		public enum CTRL_ID : uint
		{
			/// <summary>
			/// Numbered implicitly from 0: FORCE_UPGRADE_SRS is 0 and DYNAMIC_RESOLUTION is 1.
			/// Reordering these members changes their values.
			/// </summary>
			ADMIN_ACTION_FORCE_UPGRADE_SRS,
			ADMIN_ACTION_DYNAMIC_RESOLUTION,
		}

		/// <summary>
		/// Control message types (ControlMsg.type); the number is not in the tree (the caller's name).
		/// </summary>
		public enum CONTROL_TYPE : uint
		{
			/// <summary>
			/// Implicitly 0, as is STATUS_NONE below. The two live in different enums and do not
			/// clash.
			/// </summary>
			TAPPING_CLIPBOARD,
		}

		/// <summary>
		/// Key status of a control message (ControlMsg.wparam); the number is not in the tree (the
		/// caller's name).
		/// </summary>
		public enum STATUS : uint
		{
			STATUS_NONE,
		}

		public enum DEVICE_REDIRECTION_STATUS
		{
			INIT = 0
		}
		/// <summary>
		/// CMD_DESKTOP_TYPE_MICROPHONE_STATUS Type
		/// </summary>
		public enum MICROPHONE_STATUS
		{
			NO_SUBSCRIPT = -1,
			NOT_SUPPORT = 0,
			/// <summary>
			/// After the explicit NOT_SUPPORT = 0 the rest count up: WAIT_INIT is 1, INIT 2, READY
			/// 3, INIT_FAIL 4 and ADM_DISABLE 5. NO_SUBSCRIPT is -1, which the default int base
			/// type allows.
			/// </summary>
			WAIT_INIT,
			INIT,
			READY,
			INIT_FAIL,
			ADM_DISABLE
		}
		/// <summary>
		/// CMD_DESKTOP_TYPE_CLIENT_REQUEST. Request Type
		/// </summary>
		public enum REQUEST_TYPE : uint
		{
			/// <summary>
			/// SrsApp.SRS_APP_UI_CMD copies several of these numbers, so renumbering a member here
			/// changes the matching UI command too.
			/// </summary>
			CLIENT_REQ_TYPE_PROFILE = 0,
			CLIENT_REQ_TYPE_AUTO_POP_KB = 1,
			CLIENT_REQ_TYPE_POP_KB = 2,
			CLIENT_REQ_TYPE_MOUSE_ACC = 3,
			CLIENT_REQ_TYPE_SESSION = 4,
			CLIENT_REQ_TYPE_DISPLAY = 5,
			CLIENT_REQ_TYPE_BLANK_SCREEN = 6,
			CLIENT_REQ_TYPE_LOCK_INPUT = 7,
			CLIENT_REQ_TYPE_DO_AUTOLOGIN = 8,
			CLIENT_REQ_TYPE_SHOW_SOLID_COLOR_BACKGROUND = 9,
			CLIENT_REQ_TYPE_SYNC_KEYBOARD_LOCK = 10,
			CLIENT_REQ_TYPE_SET_ENCODER_PROFILE = 11,
			CLIENT_REQ_TYPE_SWITCH_ANNOTATION_MODE = 12,
			CLIENT_REQ_TYPE_INFORM_SESSION_RECORDING = 13,
			CLIENT_REQ_TYPE_LAUNCH_WACOM_TOOL = 14,
			CLIENT_REQ_TYPE_FORCE_UPGRADE = 15,
			CLIENT_REQ_TYPE_LOCK_TOUCHPAD_INPUT = 16,
			CLIENT_REQ_TYPE_RDP_RESOLUTION_CHANGED = 17
		}
		/// <summary>
		/// CMD_DESKTOP_TYPE_RCAMERA_CONTROL Type
		/// </summary>
		public enum RemoteCameraLParam
		{
			NotSupport = 0,
			AdmDisabled = 1,
			Enabled = 2,
			Ready = 3,
			InitFailed = 4,
			InOtherSession = 5
		}

		public enum RemoteCameraWParam
		{
			Status = 0,
			SessionDropped = 1
		}

		/// <summary>
		/// CMD_DESKTOP_TYPE_UAC_STATUS Type
		/// </summary>
		public enum SESSION_UAC_STATUS
		{
			/// <summary>
			/// The on/off pairs do not share one parity: UAC_ON is 0 and UAC_OFF is 1, but
			/// AIRPLAY_OFF is 4 and AIRPLAY_ON is 5. The low bit cannot stand for on or off, so
			/// compare whole values.
			/// </summary>
			UAC_ON = 0,
			UAC_OFF = 1,
			TERMINAL_DISCONNECT_ON = 2,
			TERMINAL_DISCONNECT_OFF = 3,
			AIRPLAY_OFF = 4,
			AIRPLAY_ON = 5,
			DROID_SCREEN_CAPTURE_OFF = 6,
			DROID_SCREEN_CAPTURE_ON = 7,
			RDP_SCREEN_CAPTURE_OFF = 8,
			RDP_SCREEN_CAPTURE_ON = 9,
			IOSAR_ENCODER_OFF = 10,
			IOSAR_ENCODER_ON = 11,
			VNC_SCREEN_CAPTURE_OFF = 12,
			VNC_SCREEN_CAPTURE_ON = 13,
			TERMINAL_PERMISSION_WAIT = 14,
			TERMINAL_PERMISSION_EXPIRE = 15,
			TERMINAL_PERMISSION_CANCEL = 16,
			TERMINAL_PERMISSION_ACCEPT = 17,
			DROID_SCREEN_CAPTURE_REVOKE = 18,
		}
		/// <summary>
		/// exec_streamer request type
		/// </summary>
		public enum STREAMER_REQ_TYPE
		{
			STREAMER_REQ_TYPE_USER_SESSION_SWITCH = 0,
			STREAMER_REQ_TYPE_MULTITOUCH = 1,
			STREAMER_REQ_TYPE_REMOTE_SESSION = 2,
			STREAMER_REQ_TYPE_XBOX360C = 3,
			STREAMER_REQ_TYPE_NO_CONTROL = 4,
			STREAMER_REQ_TYPE_REBOOT = 5,
			STREAMER_REQ_TYPE_CLIENT_COUNT = 6,
			STREAMER_REQ_TYPE_ENABLE_AUTOLOGIN_DLG = 7,
			STREAMER_REQ_TYPE_SESSION_CHANGED = 8,
			STREAMER_REQ_TYPE_RUSB_STATUS = 9,
			STREAMER_REQ_TYPE_SHOW_CHAT_TRANSCRIPT_WARNING = 10,
			STREAMER_REQ_TYPE_VIDEO_FRAME_INFO = 11
		}
		public enum VOICE_CHAT_EVENT
		{
			CALL = 0,
			CANCEL = 1,
			ANSWER = 2,
			REJECT = 3,
			HANG_UP = 4,
			MIC_STATE = 5
		}
		public enum VOICE_CHAT_MIC_STATE
		{
			MUTE = 0,
			NORMAL = 1
		}//wparam
		public enum VOICE_CHAT_REASON
		{
			UNKNOWN = 0,
			USER_DEMAND = 1,
			NOT_AVAILABLE = 2,
			ANOTHER_CALL = 3,
			NO_PERMISSION = 4,
			REMOTE_MIC = 5,
			PRELOGIN = 6,
			LOCK_SCREEN = 7,
			RDP_SESSION = 8,
			/// <summary>
			/// Not in the tree by number: the callers' names after RDP_SESSION.
			/// </summary>
			OP_CANCEL,
			/// <summary>
			/// These count on from RDP_SESSION = 8: OP_CANCEL is 9, OP_FAILED is 10 and
			/// OP_PERMISSION_DENIED is 11.
			/// </summary>
			OP_FAILED,
			OP_PERMISSION_DENIED,
			/// <summary>
			/// The other version's names for the reasons above of the same meaning.
			/// </summary>
			DEVICE_OFFLINE = NOT_AVAILABLE,
			/// <summary>
			/// These aliases reuse the numbers 2, 3 and 4, and because they are explicit they leave
			/// the implicit numbering above untouched. With two names per value, Enum.ToString or
			/// GetName returns one of them and .NET does not promise which, so compare values
			/// rather than names.
			/// </summary>
			DEVICE_BUSY = ANOTHER_CALL,
			SRC_PERMISSION_DENIED = NO_PERMISSION,
		}
	}

	/// <summary>
	/// One 64-byte command record: pluginID at offset 0, msgType at 2, wparam at 4, lparam at 8,
	/// and the 52-byte res tail at 12. As a Stream, its Read and Write take bytes from and put
	/// bytes into these public fields, not a backing buffer.
	/// </summary>
	public class CommandMsg : System.IO.Stream
	{
		/// <summary>
		/// Equals the sum of the field sizes: 2 + 2 + 4 + 4 + 52 = 64.
		/// </summary>
		public const int SIZE = 64;
		/// <summary>
		/// msgType of a key-press answer, its ClientRequest.LParam.ParamIndex in wparam: the other
		/// version's name for the client request, CMD_DESKTOP_TYPE_CLIENT_REQUEST.
		/// </summary>
		public const UInt16 NET_MSG_KEYPRESS_RES = IRISCommand.CMD_DESKTOP_TYPE_CLIENT_REQUEST;
		/// <summary>
		/// uint16
		/// </summary>
		public UInt16 pluginID;
		/// <summary>
		/// uint16
		/// </summary>
		public UInt16 msgType;
		/// <summary>
		/// uint32
		/// </summary>
		public UInt32 wparam;
		/// <summary>
		/// uint32
		/// </summary>
		public UInt32 lparam;
		/// <summary>
		/// byte[52]
		/// </summary>
		public byte[] res;

		/// <summary>
		/// The res length is SIZE minus the 12 header bytes. Fields start at zero, so a record
		/// built here and filled only in its header carries 52 zero bytes in res.
		/// </summary>
		public CommandMsg()
		{
			int resLength = 52; // (SIZE - 2 - 2 - 4 - 4)
			res = new byte[resLength];
			Array.Clear(res, 0, res.Length);
		}

		#region Stream override
		/// <summary>
		/// CanRead and CanWrite are true because Read serializes the fields and Write parses them.
		/// CanSeek is false since there is no position.
		/// </summary>
		public override bool CanRead
		{
			get { return true; }
		}
		public override bool CanSeek
		{
			get { return false; }
		}
		public override bool CanWrite
		{
			get { return true; }
		}
		/// <summary>
		/// No cursor is kept: the getter reports -1 and assignments are ignored. Every Read and
		/// Write therefore starts at the first field.
		/// </summary>
		public override long Position
		{
			get { return -1; }
			set { }
		}
		/// <summary>
		/// Nothing is buffered, because Write assigns the fields at once.
		/// </summary>
		public override void Flush()
		{
		}
		/// <summary>
		/// Seek and SetLength throw NotSupportedException, in line with CanSeek being false and the
		/// size being fixed at SIZE.
		/// </summary>
		public override long Seek(long offset, SeekOrigin origin)
		{
			throw new NotSupportedException("This method is not supported on a fix-size stream.");
		}
		public override void SetLength(long nLength)
		{
			throw new NotSupportedException("This method is not supported on a fix-size stream.");
		}
		/// <summary>
		/// Always 64, the size of a full record, whatever the field values.
		/// </summary>
		public override long Length
		{
			get { return SIZE; }
		}
		/// <summary>
		/// Serializes the fields in declaration order into buffer from offset, converting each with
		/// BitConverter in the host's byte order (low byte first on little-endian machines). A
		/// field is written only if all of it fits within count; the loop stops at the first one
		/// that does not, and the return value is the number of bytes written. Example: count 10
		/// writes pluginID, msgType and wparam (8 bytes); lparam would end at 12, so 8 is returned.
		/// With count of at least 64 it returns 64, and a repeat call returns the same bytes again
		/// rather than 0.
		/// </summary>
		public override int Read(byte[] buffer, int offset, int count)
		{
			var beginOffset = offset;
			var nextOffset = beginOffset;
			var endOffset = nextOffset + count;

			byte[] data = null;
			for (int i = 0; i < 5; ++i)
			{
				switch (i)
				{
					case 0: data = BitConverter.GetBytes(pluginID); break;
					case 1: data = BitConverter.GetBytes(msgType); break;
					case 2: data = BitConverter.GetBytes(wparam); break;
					case 3: data = BitConverter.GetBytes(lparam); break;
					case 4: data = res; break;
				}
				// Partial fields are never written, so the returned count always ends on a field
				// boundary.
				if (nextOffset + data.Length > endOffset) break;
				Array.Copy(data, 0, buffer, nextOffset, data.Length);
				nextOffset += data.Length;
			}

			return (nextOffset - beginOffset);
		}
		/// <summary>
		/// Parses buffer from offset in the same field order and sizes as Read, assigning each
		/// field as soon as its bytes are taken. Parsing stops at the first field that does not fit
		/// within count, so earlier fields are already overwritten and later ones keep their old
		/// values. For example, count 12 sets the four header fields and leaves res unchanged. Byte
		/// order is the host's, matching Read on the same machine.
		/// </summary>
		public override void Write(byte[] buffer, int offset, int count)
		{
			var nextOffset = offset;
			var endOffset = nextOffset + count;

			var dataLength = 0;
			byte[] data = null;
			for (int i = 0; i < 5; ++i)
			{
				switch (i)
				{
					case 0: dataLength = 2; break;
					case 1: dataLength = 2; break;
					case 2: dataLength = 4; break;
					case 3: dataLength = 4; break;
					case 4: dataLength = res.Length; break;
				}

				if (nextOffset + dataLength > endOffset) break;
				// One scratch array is reused across fields and grown with Array.Resize when a
				// longer field comes along. BitConverter reads only from index 0, so bytes left
				// over from an earlier, longer use do not matter.
				if (data == null) data = new byte[dataLength];
				else if (data.Length < dataLength) Array.Resize(ref data, dataLength);

				Array.Copy(buffer, nextOffset, data, 0, dataLength);
				nextOffset += dataLength;
				switch (i)
				{
					case 0: pluginID = BitConverter.ToUInt16(data, 0); break;
					case 1: msgType = BitConverter.ToUInt16(data, 0); break;
					case 2: wparam = BitConverter.ToUInt32(data, 0); break;
					case 3: lparam = BitConverter.ToUInt32(data, 0); break;
					// res is filled by copying into the existing array rather than replacing it,
					// so a reference to the res array taken earlier sees the new bytes.
					case 4: Array.Copy(data, 0, res, 0, dataLength); break;
				}
			}
		}
		#endregion
	}

	/// <summary>
	/// A 64-byte record of the same shape as CommandMsg, with extra fields. The offsets are
	/// pluginID 0, msgType 2, wparam 4, lparam 8, latency 12, time 16, size 20, fps 24, bandwidth
	/// 28 and abwsignature 30, with the 32-byte res from 32.
	/// </summary>
	public class CommandMsgPing : System.IO.Stream
	{
		public const int SIZE = 64;
		/// <summary>
		/// uint16
		/// </summary>
		public UInt16 pluginID;
		/// <summary>
		/// uint16
		/// </summary>
		public UInt16 msgType;
		/// <summary>
		/// uint32
		/// </summary>
		public UInt32 wparam;
		/// <summary>
		/// uint32
		/// </summary>
		public UInt32 lparam;
		/// <summary>
		/// uint32
		/// </summary>
		public UInt32 latency;
		/// <summary>
		/// uint32
		/// </summary>
		public UInt32 time;
		/// <summary>
		/// uint32
		/// </summary>
		public UInt32 size;
		/// <summary>
		/// uint32
		/// </summary>
		public UInt32 fps;
		/// <summary>
		/// uint16
		/// </summary>
		public UInt16 bandwidth;
		/// <summary>
		/// uint16
		/// </summary>
		public UInt16 abwsignature;
		/// <summary>
		/// byte[32]
		/// </summary>
		public byte[] res;

		/// <summary>
		/// 32 is 64 minus the 32 bytes of the ten fields before res, and res starts zeroed.
		/// </summary>
		public CommandMsgPing()
		{
			int resLength = 32;// (SIZE - 2 - 2 - 4 - 4 - 4 - 4 - 4 - 4 - 2 - 2)
			res = new byte[resLength];
			Array.Clear(res, 0, res.Length);
		}
		#region Stream override
		public override bool CanRead
		{
			get { return true; }
		}
		public override bool CanSeek
		{
			get { return false; }
		}
		public override bool CanWrite
		{
			get { return true; }
		}
		/// <summary>
		/// As in CommandMsg, no position is kept, so each call covers the record from pluginID
		/// onward.
		/// </summary>
		public override long Position
		{
			get { return -1; }
			set { }
		}
		public override void Flush()
		{
		}
		public override long Seek(long offset, SeekOrigin origin)
		{
			throw new NotSupportedException("This method is not supported on a fix-size stream.");
		}
		public override void SetLength(long nLength)
		{
			throw new NotSupportedException("This method is not supported on a fix-size stream.");
		}
		public override long Length
		{
			get { return SIZE; }
		}
		/// <summary>
		/// Follows the same fit-or-stop rule as CommandMsg.Read, over eleven fields. Example: count
		/// 30 fits every field through bandwidth, which ends at byte 30. abwsignature would end at
		/// 32, so 30 is returned and res is not written.
		/// </summary>
		public override int Read(byte[] buffer, int offset, int count)
		{
			var beginOffset = offset;
			var nextOffset = beginOffset;
			var endOffset = nextOffset + count;

			byte[] data = null;
			for (int i = 0; i < 11; ++i)
			{
				switch (i)
				{
					case 0: data = BitConverter.GetBytes(pluginID); break;
					case 1: data = BitConverter.GetBytes(msgType); break;
					case 2: data = BitConverter.GetBytes(wparam); break;
					case 3: data = BitConverter.GetBytes(lparam); break;
					case 4: data = BitConverter.GetBytes(latency); break;
					case 5: data = BitConverter.GetBytes(time); break;
					case 6: data = BitConverter.GetBytes(size); break;
					case 7: data = BitConverter.GetBytes(fps); break;
					case 8: data = BitConverter.GetBytes(bandwidth); break;
					case 9: data = BitConverter.GetBytes(abwsignature); break;
					case 10: data = res; break;
				}
				if (nextOffset + data.Length > endOffset) break;
				Array.Copy(data, 0, buffer, nextOffset, data.Length);
				nextOffset += data.Length;
			}

			return (nextOffset - beginOffset);
		}
		/// <summary>
		/// Mirrors Read's order and sizes. The 2-byte bandwidth and abwsignature fields reuse the
		/// 4-byte scratch array and read only its first two bytes. Fields from the first one that
		/// overflows count onward keep their values.
		/// </summary>
		public override void Write(byte[] buffer, int offset, int count)
		{
			var nextOffset = offset;
			var endOffset = nextOffset + count;

			var dataLength = 0;
			byte[] data = null;
			for (int i = 0; i < 11; ++i)
			{
				switch (i)
				{
					case 0: dataLength = 2; break;
					case 1: dataLength = 2; break;
					case 2: dataLength = 4; break;
					case 3: dataLength = 4; break;
					case 4: dataLength = 4; break;
					case 5: dataLength = 4; break;
					case 6: dataLength = 4; break;
					case 7: dataLength = 4; break;
					case 8: dataLength = 2; break;
					case 9: dataLength = 2; break;
					case 10: dataLength = res.Length; break;
				}

				if (nextOffset + dataLength > endOffset) break;
				if (data == null) data = new byte[dataLength];
				else if (data.Length < dataLength) Array.Resize(ref data, dataLength);

				Array.Copy(buffer, nextOffset, data, 0, dataLength);
				nextOffset += dataLength;
				switch (i)
				{
					case 0: pluginID = BitConverter.ToUInt16(data, 0); break;
					case 1: msgType = BitConverter.ToUInt16(data, 0); break;
					case 2: wparam = BitConverter.ToUInt32(data, 0); break;
					case 3: lparam = BitConverter.ToUInt32(data, 0); break;
					case 4: latency = BitConverter.ToUInt32(data, 0); break;
					case 5: time = BitConverter.ToUInt32(data, 0); break;
					case 6: size = BitConverter.ToUInt32(data, 0); break;
					case 7: fps = BitConverter.ToUInt32(data, 0); break;
					case 8: bandwidth = BitConverter.ToUInt16(data, 0); break;
					case 9: abwsignature = BitConverter.ToUInt16(data, 0); break;
					case 10: Array.Copy(data, 0, res, 0, dataLength); break;
				}
			}
		}
		#endregion
	}

	/// <summary>
	/// A 64-byte record: pluginID at 0, msgType at 2, eventType at 4, param at 8, then the three
	/// DrawObject uints ID, Type and Index at 12, 16 and 20, and res from 24.
	/// </summary>
	public class CommandMsgArEvent : System.IO.Stream
	{
		public const int SIZE = 64;
		/// <summary>
		/// uint16
		/// </summary>
		public UInt16 pluginID;
		/// <summary>
		/// uint16
		/// </summary>
		public UInt16 msgType;
		/// <summary>
		/// uint32
		/// </summary>
		public UInt32 eventType;
		/// <summary>
		/// uint32
		/// </summary>
		public UInt32 param;

		/// <summary>
		/// Serialized inline rather than as a reference: its three values occupy bytes 12 to 23 of
		/// the record. The constructor sets it. Read tolerates null here and Write does not.
		/// </summary>
		public DrawObject drawObject;

		/// <summary>
		/// byte[40]
		/// </summary>
		public byte[] res;

		/// <summary>
		/// A plain holder for three uints, taking twelve bytes when CommandMsgArEvent serializes
		/// it.
		/// </summary>
		public class DrawObject
		{
			/// <summary>
			/// uint32
			/// </summary>
			public UInt32 ID;
			/// <summary>
			/// uint32
			/// </summary>
			public UInt32 Type;
			/// <summary>
			/// uint32
			/// </summary>
			public UInt32 Index;
		}

		/// <summary>
		/// 64 - (2 + 2 + 4 + 4 + 3 * 4) = 40 bytes of res. drawObject is created here so Write has
		/// an object to fill.
		/// </summary>
		public CommandMsgArEvent()
		{
			int resLength = SIZE - (2 + 2 + 4 + 4 + 3 * 4);
			drawObject = new DrawObject();
			res = new byte[resLength];
			Array.Clear(res, 0, res.Length);
		}

		#region Stream override
		public override bool CanRead
		{
			get { return true; }
		}
		public override bool CanSeek
		{
			get { return false; }
		}
		public override bool CanWrite
		{
			get { return true; }
		}
		public override long Position
		{
			get { return -1; }
			set { }
		}
		public override void Flush()
		{
		}
		public override long Seek(long offset, SeekOrigin origin)
		{
			throw new NotSupportedException("This method is not supported on a fix-size stream.");
		}
		public override void SetLength(long nLength)
		{
			throw new NotSupportedException("This method is not supported on a fix-size stream.");
		}
		public override long Length
		{
			get { return SIZE; }
		}
		/// <summary>
		/// Follows the same fit-or-stop rule as CommandMsg.Read, over eight fields.
		/// </summary>
		public override int Read(byte[] buffer, int offset, int count)
		{
			var beginOffset = offset;
			var nextOffset = beginOffset;
			var endOffset = nextOffset + count;

			byte[] data = null;
			for (int i = 0; i < 8; ++i)
			{
				switch (i)
				{
					case 0: data = BitConverter.GetBytes(pluginID); break;
					case 1: data = BitConverter.GetBytes(msgType); break;
					case 2: data = BitConverter.GetBytes(eventType); break;
					case 3: data = BitConverter.GetBytes(param); break;
					// If drawObject is null, these cases leave data holding param's four bytes.
					// param is then written again in each of the three DrawObject slots, and the
					// record length stays 64.
					case 4: if (drawObject != null) data = BitConverter.GetBytes(drawObject.ID); break;
					case 5: if (drawObject != null) data = BitConverter.GetBytes(drawObject.Type); break;
					case 6: if (drawObject != null) data = BitConverter.GetBytes(drawObject.Index); break;
					case 7: data = res; break;
				}
				if (nextOffset + data.Length > endOffset) break;
				Array.Copy(data, 0, buffer, nextOffset, data.Length);
				nextOffset += data.Length;
			}

			return (nextOffset - beginOffset);
		}
		/// <summary>
		/// Mirrors Read. It dereferences drawObject to size fields 4 to 6, so a null drawObject
		/// throws NullReferenceException once the first four fields have fit and been set.
		/// </summary>
		public override void Write(byte[] buffer, int offset, int count)
		{
			var nextOffset = offset;
			var endOffset = nextOffset + count;

			var dataLength = 0;
			byte[] data = null;
			for (int i = 0; i < 8; ++i)
			{
				switch (i)
				{
					// Marshal.SizeOf on the field's runtime type gives 2 for UInt16 and 4 for
					// UInt32, the same sizes the other record classes write as literals.
					case 0: dataLength = Marshal.SizeOf(pluginID.GetType()); break;
					case 1: dataLength = Marshal.SizeOf(msgType.GetType()); break;
					case 2: dataLength = Marshal.SizeOf(eventType.GetType()); break;
					case 3: dataLength = Marshal.SizeOf(param.GetType()); break;
					case 4: dataLength = Marshal.SizeOf(drawObject.ID.GetType()); break;
					case 5: dataLength = Marshal.SizeOf(drawObject.Type.GetType()); break;
					case 6: dataLength = Marshal.SizeOf(drawObject.Index.GetType()); break;
					case 7: dataLength = res.Length; break;
				}

				if (nextOffset + dataLength > endOffset) break;
				if (data == null) data = new byte[dataLength];
				else if (data.Length < dataLength) Array.Resize(ref data, dataLength);

				Array.Copy(buffer, nextOffset, data, 0, dataLength);
				nextOffset += dataLength;
				switch (i)
				{
					case 0: pluginID = BitConverter.ToUInt16(data, 0); break;
					case 1: msgType = BitConverter.ToUInt16(data, 0); break;
					case 2: eventType = BitConverter.ToUInt32(data, 0); break;
					case 3: param = BitConverter.ToUInt32(data, 0); break;
					case 4: drawObject.ID = BitConverter.ToUInt32(data, 0); break;
					case 5: drawObject.Type = BitConverter.ToUInt32(data, 0); break;
					case 6: drawObject.Index = BitConverter.ToUInt32(data, 0); break;
					case 7: Array.Copy(data, 0, res, 0, dataLength); break;
				}
			}
		}
		#endregion
	}

	/// <summary>
	/// Holds only the SIZE constant and value enums, with no instance state.
	/// </summary>
	public class SOSAR
	{
		// AR EVENT
		public const int SIZE = 64;

		public enum ArEvent
		{
			AR_EVENT_DELETE = 0,
			AR_EVENT_SELECT = 1,
			AR_EVENT_ADD_OBJECT = 2,
			AR_EVENT_MIC_STATE = 3,
			AR_EVENT_FLASHLIGHT = 4,
			AR_EVENT_PAUSE_CAPTURE = 5
		};

		public enum DeleteParam
		{
			AR_DELETE_LAST = 0,
			AR_DELETE_ALL = 1,
			AR_DELETE_ALL_CUSTOMER = 2,
			AR_DELETE_ALL_SUPPORTER = 3,
			AR_DELETE_SELECTED = 4,
			AR_DELETE_ID = 5
		};
		public enum MicState
		{
			AR_MIC_STATE_MUTE = 0,
			AR_MIC_STATE_OPEN = 1
		};

		public enum Flashlight
		{
			 AR_FLASHLIGHT_OFF = 0,
			AR_FLASHLIGHT_ON = 1
		};
		public enum Capture
		{
			 AR_CAPTURE_OFF = 0,
			AR_CAPTURE_ON = 1
		};

		public enum ObjectType
		{
			AR_OBJECT_TYPE_ARROW = 0,
			AR_OBJECT_TYPE_LINE = 1,
			AR_OBJECT_TYPE_ELLIPSE = 2,
			AR_OBJECT_TYPE_TEXT = 3 // AR回傳文字色碼 #AARRGGBB
		}
	}

	#region input
	/// <summary>
	/// Numeric codes for control messages, grouped in ranges. Input events run from 1 to 32, user
	/// and key codes from 64 to 81, annotation from 112 to 116, AR from 128 to 133, relative mouse
	/// at 138 and 139, and protocol from 256 to 258. The rest are the single-bit values 4096, 2^30
	/// and 2^31.
	/// </summary>
	public class IRISControl
	{
		// ControlMsgType
		public const uint CONTROL_MSG_KEYDOWN = 1;
		public const uint CONTROL_MSG_KEYUP = 2;
		public const uint CONTROL_MSG_LBUTTONDBLCLK = 4;
		public const uint CONTROL_MSG_LBUTTONDOWN = 5;
		public const uint CONTROL_MSG_LBUTTONUP = 6;
		public const uint CONTROL_MSG_RBUTTONDBLCLK = 7;
		public const uint CONTROL_MSG_RBUTTONDOWN = 8;
		public const uint CONTROL_MSG_RBUTTONUP = 9;
		public const uint CONTROL_MSG_MOUSEMOVE = 10;
		public const uint CONTROL_MSG_WHEELMOVE = 11;
		public const uint CONTROL_MSG_LBUTTONCLK = 12;
		public const uint CONTROL_MSG_RBUTTONCLK = 13;
		public const uint CONTROL_MSG_MBUTTONDOWN = 14;
		public const uint CONTROL_MSG_MBUTTONUP = 15;
		/// <summary>
		/// GESTURE_BEGAN and MULTITOUCHDOWN are both 16, and GESTURE_END and MULTITOUCHUP are both
		/// 17. Code comparing against these numbers cannot tell the names apart, and a switch
		/// cannot use both as case labels.
		/// </summary>
		public const uint CONTROL_MSG_GESTURE_BEGAN = 16;
		public const uint CONTROL_MSG_GESTURE_END = 17;
		public const uint CONTROL_MSG_MULTITOUCHDOWN = 16;// wParam
		public const uint CONTROL_MSG_MULTITOUCHUP = 17;// wParam
		public const uint CONTROL_MSG_JOYSTICK = 18;
		public const uint CONTROL_MSG_DIGITIZERDOWN = 19;//Pen down
		public const uint CONTROL_MSG_DIGITIZERUP = 20;//Pen up
		public const uint CONTROL_MSG_DIGITIZERMOVE = 21;//Pen move
		public const uint CONTROL_MSG_DIGITIZERHOVER = 22;//Pen hover
		public const uint CONTROL_MSG_XBUTTONDBLCLK = 23;
		public const uint CONTROL_MSG_XBUTTONDOWN = 24;
		public const uint CONTROL_MSG_XBUTTONUP = 25;
		public const uint CONTROL_MSG_PINCH = 32;

		// annotation message
		public const uint CONTROL_MSG_ANNOTATION_LBUTTON_DOWN = 112;
		public const uint CONTROL_MSG_ANNOTATION_LBUTTON_UP = 113;
		public const uint CONTROL_MSG_ANNOTATION_MOUSE_MOVE = 114;
		public const uint CONTROL_MSG_ANNOTATION_MOUSE_MOVEREL = 115;
		public const uint CONTROL_MSG_ANNOTATION_MOUSE_MOVERELEX = 116;

		//AR Message
		public const uint CONTROL_MSG_AR_DRAW_DOWN = 128;
		public const uint CONTROL_MSG_AR_DRAW_MOVE = 129;
		public const uint CONTROL_MSG_AR_DRAW_UP = 130;
		public const uint CONTROL_MSG_AR_MOVE_DOWN = 131;
		public const uint CONTROL_MSG_AR_MOVE_MOVE = 132;
		public const uint CONTROL_MSG_AR_MOVE_UP = 133;

		public const uint CONTROL_MSG_MOUSEMOVEREL = 138;
		public const uint CONTROL_MSG_MOUSEMOVERELEX = 139;
		/// <summary>
		/// 4096 is the single bit 1 &lt;&lt; 12.
		/// </summary>
		public const uint CONTROL_MSG_MOUSESENSITIVITY = 4096;
		public const uint CONTROL_MSG_HIDINPUT = 1073741824; // 2^30
		/// <summary>
		/// 2147483648 is 0x80000000, above int.MaxValue; it fits only because these constants are
		/// uint.
		/// </summary>
		public const uint CONTROL_MSG_HEARTBEAT = 2147483648; // 2^31

		public const uint CONTROL_MSG_USER1 = 64;
		public const uint CONTROL_MSG_USER2 = 65;
		public const uint CONTROL_MSG_SPECIAL_KEY = 66;
		public const uint CONTROL_MSG_RAW_KEY_CODE = 67;
		public const uint CONTROL_MSG_FPS_UP = 80;
		public const uint CONTROL_MSG_FPS_DOWN = 81;

		// msg of iris protocol start at 256 and user msg start 512.
		public const uint CONTROL_MSG_QUIT = 256;
		public const uint CONTROL_MSG_CONNECT = 257;
		public const uint CONTROL_MSG_DISCONNECT = 258;

		// quality related info is bundle into wparam
		// send_message bit
		public const uint QUALITY_MASK_USE_SEND_MESSAGE = 0x10000;
		public const uint QUALITY_MASK_DM_MODE = 0x20000;

		// AndroidCtrlButton
		public enum AndroidCtrlButtons // must match UI define
		{
			Undefined = 0,
			Home = 1,
			Back = 2,
			Switch = 3,
			Menu = 4,
			// below buttons are not visiable in UI
			Reboot = 5,
			ScreenOn = 6
		}
	}

	///////////////////////////////////////////////////////////////
	//Struct for CONTROL message
	#endregion

	[StructLayout(LayoutKind.Explicit)]
	public struct ControlMsg
	{
		/// <summary>
		/// Matches Marshal.SizeOf of this layout, since the last uint starts at 8 and ends at 12.
		/// </summary>
		public const int SIZE = 12;
		// For keyboard messages
		[FieldOffset(0)] public uint type;
		/// <summary>
		/// The uint words and the byte-level fields below share storage. wparam covers flags,
		/// action and scanCode at bytes 4 to 7, and lparam covers uniCode, flags2 and reserve at
		/// bytes 8 to 11. Writing one view overwrites the other.
		/// </summary>
		[FieldOffset(4)] public uint wparam;
		[FieldOffset(8)] public uint lparam;
		// For mouse buttons stuff
		[FieldOffset(4)] public byte flags;
		[FieldOffset(5)] public byte action;
		/// <summary>
		/// Example on a little-endian host: wparam 0x00410201 reads back as flags 1, action 2 and
		/// scanCode 0x41.
		/// </summary>
		[FieldOffset(6)] public ushort scanCode;
		[FieldOffset(8)] public ushort uniCode;
		[FieldOffset(10)] public byte flags2;
		[FieldOffset(11)] public byte reserve;

		/// <summary>
		/// Resets every field to zero.
		/// </summary>
		public void Clear()
		{
			// Zero (quick) initialize (might too early)
			type = 0;
			wparam = 0;
			lparam = 0;
			// Because the byte fields overlay wparam and lparam, the three uint assignments above
			// already zero all 12 bytes. These later assignments set zero again.
			flags = 0;
			flags2 = 0;
			reserve = 0;
			uniCode = 0;
			scanCode = 0;
			action = 0;
		}

		/// <summary>
		/// A parameterless struct constructor needs C# 10 or later and runs only for new
		/// ControlMsg(). default(ControlMsg) and array elements skip it, but the runtime zeroes
		/// them anyway.
		/// </summary>
		public ControlMsg()
		{
			// Zero (quick) initialize (might too early)
			type = 0;
			wparam = 0;
			lparam = 0;
			flags = 0;
			flags2 = 0;
			reserve = 0;
			uniCode = 0;
			scanCode = 0;
			action = 0;
		}

		/// <summary>
		/// GCHandle.Alloc receives the struct boxed, so it pins a copy, and later changes to this
		/// value do not reach it. Marshal.Copy then takes the 12 bytes in field layout, each value
		/// in host byte order. The finally block frees the handle whether or not the copy throws.
		/// </summary>
		public byte[] ToBytes()
		{
			// Marshal.SizeOf of this explicit layout is 12, the same as SIZE.
			byte[] rawData = new byte[Marshal.SizeOf(typeof(ControlMsg))];

			GCHandle handle = GCHandle.Alloc(this, GCHandleType.Pinned);
			try
			{
				Marshal.Copy(handle.AddrOfPinnedObject(), rawData, 0, rawData.Length);
				return rawData;
			}
			finally
			{
				handle.Free();
			}
		}
		/// <summary>
		/// Copies the first SIZE bytes of the array into unmanaged memory and marshals them back
		/// into a struct, the reverse of ToBytes, so FromBytes(m.ToBytes()) yields the same field
		/// values. Bytes past the twelfth are ignored. An array shorter than 12 makes Marshal.Copy
		/// throw before any structure is built.
		/// </summary>
		public static ControlMsg FromBytes(byte[] bytes)
		{
			int length = ControlMsg.SIZE;
			IntPtr buffer = Marshal.AllocHGlobal(length);

			try
			{
				Marshal.Copy(bytes, 0, buffer, length);
				return (ControlMsg)Marshal.PtrToStructure(buffer, typeof(ControlMsg));
			}
			finally
			{
				// Runs even when the copy or the conversion throws, so the unmanaged buffer is
				// always released.
				Marshal.FreeHGlobal(buffer);
			}
		}
	}
}
