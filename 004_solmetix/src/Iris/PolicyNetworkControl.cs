using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Iris
{
	public class PolicyNetworkControl : JsonInfoExt
	{
		public PolicyNetworkControl(string jstr = null) : base(jstr)
		{
		}

		public PolicyNetworkControl(JsonNode jNode) : base(jNode)
		{
		}

		public bool EnableIPV6
		{
			// The getter reads max_ip_version at the top level, and IPv6 counts as on for version
			// 6 or higher.
			get => this._jsonNode["max_ip_version"] == null ? false : (this._jsonNode["max_ip_version"]).GetValue<int>() >= 6;
			set
			{
				// The setter writes max_ip_version at the top level, where the getter reads.
				this._jsonNode["max_ip_version"] = (value ? 6 : 4);
			}
		}
	}
}
