/*
 * Wraps security-control JSON: two flags are read directly, plus optional session-recording
 * objects parsed in the constructor from copies of their sub-objects. ToJsonString writes those
 * objects back before serializing, so changes made through GetSessionRecordingPolicy reach the
 * output only through that call.
 */
using System.Text.Json;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Iris
{
	public class PolicySecurityControl : JsonInfoExt
	{
		public PolicySecurityControl(string jstr = null) : base(jstr)
		{
			// A recording object exists only when its key is present; otherwise the property stays
			// null and GetSessionRecordingPolicy returns null.
			if(this._jsonNode["force_session_recording"] != null)
			{
				this.SessionRecording = new PolicySessionRecording(this._jsonNode["force_session_recording"]?.ToJsonString());
			}
			if(this._jsonNode["sos_force_session_recording"] != null)
			{
				this.SessionRecordingSos = new PolicySessionRecording(this._jsonNode["sos_force_session_recording"]?.ToJsonString());
			}
		}

		private PolicySessionRecording SessionRecording
		{
			get; 
		}

		private PolicySessionRecording SessionRecordingSos
		{
			get;
		}

		public bool AllowSaveOSC
		{
			// A missing key or JSON null compares unequal to false, so the default is true.
			get => this._jsonNode["save_credential"]?.GetValue<bool>() != false;
			set
			{
				if(this.AllowSaveOSC != value)
				{
					this._jsonNode["save_credential"] = value;
				}
			}
		}

		public bool AllowSaveSecurityCode
		{
			get => this._jsonNode["save_security_code"]?.GetValue<bool>() != false;
			set
			{
				if(this.AllowSaveSecurityCode != value)
				{
					this._jsonNode["save_security_code"] = value;
				}
			}
		}

		public PolicySessionRecording GetSessionRecordingPolicy(bool isSos)
		{
			if(isSos)
			{
				return this.SessionRecordingSos;
			}

			return SessionRecording;
		}

		public override string ToJsonString()
		{
			if(SessionRecording != null)
			{
				this._jsonNode["force_session_recording"] = SessionRecording.GetRoot();
			}
			if(SessionRecordingSos != null)
			{
				this._jsonNode["sos_force_session_recording"] = SessionRecordingSos.GetRoot();
			}
			return base.ToJsonString();
		}
	}
}
