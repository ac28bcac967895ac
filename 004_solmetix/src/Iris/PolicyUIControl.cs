/*
 * Wraps UI-control settings in a JSON object. Four bubble flags live in a nested "conn_bubble"
 * object that the setters create on demand. The menu and logon flags sit at the top level and
 * default to true, and the notes-access level is kept as a number mapped onto AccessSrsNotesDef.
 * Setters write only when the value changes from what the getter reports.
 */
using System;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Iris
{
	public class PolicyUIControl : JsonInfoExt
	{
		public PolicyUIControl(string jstr = null) : base(jstr)
		{

		}
		/// <summary>
		/// Undefined is what the getter returns for a missing key or any number outside 0 to 2, and
		/// the setter can still write it as -1.
		/// </summary>
		public enum AccessSrsNotesDef
		{
			Undefined = -1,
			Disabled = 0x0, // no access
			Read = 0x1, // read-only
			ReadWrite = 0x2, // read-write
		}

		public bool ShowCmptBubble
		{
			// Yields false only for an explicit false; a missing "conn_bubble" object, a missing
			// flag, or JSON null at either level reads true.
			get => this._jsonNode["conn_bubble"]?["show_cmpt_bubble"]?.GetValue<bool>() != false; // default is true
			set
			{
				if(this.ShowCmptBubble != value)
				{
					// The new object holds just this flag, e.g. setting ShowCmptBubble false on
					// empty JSON gives {"conn_bubble":{"show_cmpt_bubble":false}}; later bubble
					// setters add to that object.
					if(this._jsonNode["conn_bubble"] == null)
					{
						this._jsonNode["conn_bubble"] = new JsonObject()
						{
							["show_cmpt_bubble"] = value
						};
					}
					else
					{
						this._jsonNode["conn_bubble"]["show_cmpt_bubble"] = value;
					}
					
				}
			}
		}

		public bool ShowFileBubble
		{
			get => this._jsonNode["conn_bubble"]?["show_file_bubble"]?.GetValue<bool>() != false; // default is true
			set
			{
				if(this.ShowFileBubble != value)
				{
					if(this._jsonNode["conn_bubble"] == null)
					{
						this._jsonNode["conn_bubble"] = new JsonObject()
						{
							["show_file_bubble"] = value
						};
					}
					else
					{
						this._jsonNode["conn_bubble"]["show_file_bubble"] = value;
					}
				}
			}
		}

		public bool ShowRemoteBubble
		{
			get => this._jsonNode["conn_bubble"]?["show_remote_bubble"]?.GetValue<bool>() != false; // default is true
			set
			{
				if(this.ShowRemoteBubble != value)
				{
					if(this._jsonNode["conn_bubble"] == null)
					{
						this._jsonNode["conn_bubble"] = new JsonObject()
						{
							["show_remote_bubble"] = value
						};
					}
					else
					{
						this._jsonNode["conn_bubble"]["show_remote_bubble"] = value;
					}
				}
			}
		}

		public bool ShowPremiumToolBubble
		{
			// Goes through GetBooleanValue with true as the fallback, not the != false test the
			// other bubble getters use.
			get => this.GetBooleanValue(this._jsonNode["conn_bubble"]?["show_premium_tool_bubble"], true);  // default is true
			set
			{
				if(this.ShowPremiumToolBubble != value)
				{
					if(this._jsonNode["conn_bubble"] == null)
					{
						this._jsonNode["conn_bubble"] = new JsonObject()
						{
							["show_premium_tool_bubble"] = value
						};
					}
					else
					{
						this._jsonNode["conn_bubble"]["show_premium_tool_bubble"] = value;
					}
				}
			}
		}

		public bool ShowOSLogon
		{
			get => this._jsonNode["show_os_logon"]?.GetValue<bool>() != false;  
			set
			{
				if(this.ShowOSLogon != value)
				{
					this._jsonNode["show_os_logon"] = value;
				}
			}
		}

		public bool ShowMenuWacomBridge
		{
			get => this._jsonNode["wacom_bridge"]?.GetValue<bool>() != false; // default is true
			set
			{
				if(this.ShowMenuWacomBridge != value)
				{
					this._jsonNode["wacom_bridge"] = value;
				}
			}
		}

		public bool ShowMenuDeviceRedirect
		{
			get => this._jsonNode["device_redirect"]?.GetValue<bool>() != false; // default is true
			set
			{
				if(this.ShowMenuDeviceRedirect != value)
				{
					this._jsonNode["device_redirect"] = value;
				}
			}
		}

		public bool ShowMenuRemoteMic
		{
			get => this._jsonNode["remote_mic"]?.GetValue<bool>() != false; // default is true
			set
			{
				if(this.ShowMenuRemoteMic != value)
				{
					this._jsonNode["remote_mic"] = value;
				}
			}
		}

		public string MyCalendarUrl
		{
			get => this._jsonNode["my_calendar"]?.GetValue<string>();
			set
			{
				if(this.MyCalendarUrl != value)
				{
					this._jsonNode["my_calendar"] = value;
				}
			}
		}

		public AccessSrsNotesDef AccessComputerNotes
		{
			get
			{
				// GetInt64Value falls back to -1; the value is cast to int and kept only if it
				// names an enum member, so 1 gives Read and 7 gives Undefined.
				var value = this.GetInt64Value(this._jsonNode["access_computer_notes"], -1); // default = -1 #undefined
				AccessSrsNotesDef type = AccessSrsNotesDef.Undefined;
				if(Enum.IsDefined(typeof(AccessSrsNotesDef), (int) value))
				{
					type = (AccessSrsNotesDef) value;
				}
				return type;
			}
			set
			{
				if(this.AccessComputerNotes != value)
				{
					// Stored as the enum's number, so Undefined is written as -1 rather than
					// removing the key.
					this._jsonNode["access_computer_notes"] = (int) value;
				}
			}
		}

		public bool SosInvitationLink
		{
			get => this.GetBooleanValue(this._jsonNode["sos_invitation_link"], false);  // default is false
			set
			{
				if(this.SosInvitationLink != value)
				{
					this._jsonNode["sos_invitation_link"] = value;
				}
			}
		}

	}
}
