/*
 * Holds one session-recording policy: a size limit that reads 0 when missing and is written on
 * every set, and a storage path that reads null when missing.
 */
using solmetix.Utilities;

namespace solmetix.Iris
{
	public class PolicySessionRecording : JsonInfoExt
	{
		public PolicySessionRecording(string jstr = null) : base(jstr)
		{
		}

		public int MaxSizeMb
		{
			get => this._jsonNode["max_size_mb"]?.GetValue<int>() ?? 0;
			set
			{
				this._jsonNode["max_size_mb"] = value;
			}
		}

		public string StoragePath
		{
			get => this._jsonNode["storage_path"]?.GetValue<string>();
			set
			{
				if(this.StoragePath != value)
				{
					this._jsonNode["storage_path"] = value;
				}
			}
		}
	}
}
