/*
 * Wraps one team's experiment settings from a JSON object, exposing two flags as tri-state
 * integers plus an options object that is parsed from its own separate copy of the
 * "session_interface_v4_options" entry.
 */
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Iris
{
	public class PolicyExperimentTeam : JsonInfoExt
	{
		public PolicyExperimentTeam(string jstr = null) : base(jstr)
		{
			V4Options = new SessionInterfaceV4Options(_jsonNode["session_interface_v4_options"]?.ToJsonString());
		}

		/// <summary>
		///  -1:undefined 0:false 1:true
		/// </summary>
		public int SessionInterfaceV4
		{
			get
			{
				// A missing key and a key holding JSON null both read as -1; any other value that
				// GetBooleanValue does not report as false reads as 1.
				if(this._jsonNode["session_interface_v4"] == null)
				{
					return -1;
				}
				return GetBooleanValue(this._jsonNode["session_interface_v4"]) != false ? 1 : 0;
			}
			set
			{
				// Removing the key on -1 makes the getter return -1 again; any other number is
				// stored as given, so 5 is written as 5.
				if(value == -1)
				{
					this._jsonNode.AsObject().Remove("session_interface_v4");
				}
				else
				{
					this._jsonNode["session_interface_v4"] = value;
				}
			}
		}

		public SessionInterfaceV4Options V4Options { get; private set; }

		/// <summary>
		/// -1:undefined 0:false 1:true
		/// </summary>
		public int LockKeyboardMouseTouchpad
		{
			get
			{
				if(this._jsonNode["lock_kbms_tp"] == null)
				{
					return -1;
				}
				return GetBooleanValue(this._jsonNode["lock_kbms_tp"]) != false ? 1 : 0;
			}
			set {
				if(value == -1)
				{
					this._jsonNode.AsObject().Remove("lock_kbms_tp");
				}
				else
				{
					this._jsonNode["lock_kbms_tp"] = value;
				}
			}
		}
	}
}
