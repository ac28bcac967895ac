/*
 * Exposes one setting, the "notification" entry nested under "feature_control", reading an empty
 * string when either level is missing.
 */
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Iris
{
	public class PolicyPolicy : JsonInfoExt
	{
		public PolicyPolicy(string jstr = null) : base(jstr)
		{
		}

		public string NotificationTime
		{
			get => this._jsonNode["feature_control"]?["notification"]?.GetValue<string>() ?? "";
			set
			{
				if(this.NotificationTime != value)
				{
					// Creates the parent object only when needed; an existing "feature_control"
					// keeps its other entries.
					if(this._jsonNode["feature_control"] == null)
					{
						this._jsonNode["feature_control"] = new JsonObject()
						{
							["notification"] = value
						};
					}
					else
					{
						this._jsonNode["feature_control"]["notification"] = value;
				}
				}
			}
		}

	}
}
