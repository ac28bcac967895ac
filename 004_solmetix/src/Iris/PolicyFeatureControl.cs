/*
 * Reads and writes feature-control settings kept in a JSON object, each property mapping to one
 * key and supplying a fixed fallback when the key is missing. A static table gives per-flag
 * defaults separately from the property getters. Most setters write only when the value differs
 * from what the getter returns, so assigning the fallback to a missing key leaves the key absent.
 */
using System.Collections.Generic;
using System.Text.Json.Nodes;

using solmetix.Utilities;

namespace solmetix.Iris
{
	public class PolicyFeatureControl : JsonInfoExt
	{
		public enum FeatureControlFlag
		{
			ShareMyDesktop = 0,
			ShareMyDesktopSos = 1,
			RemoteStylus = 2,
			Notification = 3,
			AudioQuality = 4,
			AudioQualitySos = 5,
			Quic = 6,
			QuicSos = 7,
			UpdateService = 8,
		}

		/// <summary>
		/// Every enum member has an entry, so GetDefaultValue's false fallback applies only to
		/// numbers cast to FeatureControlFlag outside 0 to 8.
		/// </summary>
		private static Dictionary<FeatureControlFlag, bool> _featureControlDefaultValues = new Dictionary<FeatureControlFlag, bool>()
		{
			{ FeatureControlFlag.ShareMyDesktop, true },
			{ FeatureControlFlag.ShareMyDesktopSos, true },
			{ FeatureControlFlag.RemoteStylus, false },
			{ FeatureControlFlag.Notification, true },
			{ FeatureControlFlag.AudioQuality, true },
			{ FeatureControlFlag.AudioQualitySos, true },
			{ FeatureControlFlag.Quic, false },
			{ FeatureControlFlag.QuicSos, false },
			{ FeatureControlFlag.UpdateService, false },
		};

		public PolicyFeatureControl(string jstr = null) : base(jstr)
		{
		}

		public static bool GetDefaultValue(FeatureControlFlag flag)
		{
			if (_featureControlDefaultValues.TryGetValue(flag, out var value))
			{
				return value;
			}

			// The default value when featureControlDefaultValues doesn't have the flag.
			return false;
		}

		public int AudioQuality
		{
			// GetValue<int> throws when the stored value is not a number that fits an int; a
			// missing key or JSON null gives 0.
			get => this._jsonNode["audio_quality"]?.GetValue<int>() ?? 0;
			set
			{
				// Comparing first means assigning 0 while the key is absent writes nothing.
				if(this.AudioQuality != value)
				{
					this._jsonNode["audio_quality"] = value;
				}
			}
		}

		public int AudioQualitySos
		{
			get => this._jsonNode["sos_audio_quality"]?.GetValue<int>() ?? 0;
			set
			{
				if(this.AudioQualitySos != value)
				{
					this._jsonNode["sos_audio_quality"] = value;
				}
			}
		}

		public string ConnFps
		{
			get => this._jsonNode["conn_fps"]?.GetValue<string>() ?? "on";
			set
			{
				if(this.ConnFps != value)
				{
					this._jsonNode["conn_fps"] = value;
				}
			}
		}

		public string ConnFpsSos
		{
			get => this._jsonNode["sos_conn_fps"]?.GetValue<string>() ?? "on";
			set
			{
				if(this.ConnFpsSos != value)
				{
					this._jsonNode["sos_conn_fps"] = value;
				}
			}
		}

		public bool ShareScreen
		{
			get
			{
				bool? value = this._jsonNode["share_screen"]?.GetValue<bool>();
				// Missing or null reads as true. For example, with no "share_screen" key, setting
				// true skips the write and setting false adds "share_screen": false.
				return value == null || value.Value;
			}
			set
			{
				if(this.ShareScreen != value)
				{
					this._jsonNode["share_screen"] = value;
				}
			}
		}

		public bool ShareScreenSos
		{
			get
			{
				bool? value = this._jsonNode["sos_share_screen"]?.GetValue<bool>();
				return value == null || value.Value;
			}
			set
			{
				if(this.ShareScreenSos != value)
				{
					this._jsonNode["sos_share_screen"] = value;
				}
			}
		}

		public int VideoCodec
		{
			// The fallback 2 is only returned for a missing key; it is never written back by the
			// getter.
			get => this._jsonNode["video_codec"]?.GetValue<int>() ?? 2;
			set
			{
				if(this.VideoCodec != value)
				{
					this._jsonNode["video_codec"] = value;
				}
			}
		}

		public int VideoCodecSos
		{
			get => this._jsonNode["sos_video_codec"]?.GetValue<int>() ?? 2;
			set
			{
				if(this.VideoCodecSos != value)
				{
					this._jsonNode["sos_video_codec"] = value;
				}
			}
		}

		public string VideoProfile
		{
			get => this._jsonNode["video_profile"]?.GetValue<string>() ?? "on";
			set
			{
				if(this.VideoProfile != value)
				{
					this._jsonNode["video_profile"] = value;
				}
			}
		}

		public string VideoProfileSos
		{
			get => this._jsonNode["sos_video_profile"]?.GetValue<string>() ?? "on";
			set
			{
				if(this.VideoProfileSos != value)
				{
					this._jsonNode["sos_video_profile"] = value;
				}
			}
		}

		public bool RemoteStylus
		{
			// Delegates to GetBooleanValue with false as the fallback, unlike Quic, which reads
			// the value directly with GetValue<bool>.
			get => this.GetBooleanValue(this._jsonNode["remote_stylus"], false);
			set
			{
				if(this.RemoteStylus != value)
				{
					this._jsonNode["remote_stylus"] = value;
				}
			}
		}

		public bool Quic
		{
			get => this._jsonNode["quic"]?.GetValue<bool>() ?? false;
			set
				{
					if(this.Quic != value)
					{
						this._jsonNode["quic"] = value;
					}
				}
		}

		public bool QuicSos
		{
			get => this._jsonNode["sos_quic"]?.GetValue<bool>() ?? false;
			set
			{
				if(this.QuicSos != value)
				{
					this._jsonNode["sos_quic"] = value;
				}
			}
		}

		public bool UpdateService
		{
			get => this._jsonNode["update_service"]?.GetValue<bool>() ?? false;
			set
			{
				// Unlike the other setters, this one writes every time, so assigning false to a
				// missing key still adds "update_service": false.
				this._jsonNode["update_service"] = value;
			}
		}
	}
}
