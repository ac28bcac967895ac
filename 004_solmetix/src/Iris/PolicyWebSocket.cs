/*
 * Wraps websocket settings from a JSON object: a gateway string, a ping interval reading 540 when
 * missing, and a channel list. The open flag is held in a plain field outside the JSON.
 */
using solmetix.Utilities;
using System.Collections.Generic;
using System.Text.Json.Nodes;

namespace solmetix.Iris
{
	public class PolicyWebSocket : JsonInfoExt
	{
		private bool _isOpen = false;
		public PolicyWebSocket(string jstr = null) : base(jstr)
		{
			
		}

		public string ApiGateway
		{
			get => this._jsonNode["api_gateway"]?.GetValue<string>() ?? "";
			set
			{
				if(this.ApiGateway != value)
				{
					this._jsonNode["api_gateway"] = value;
				}
			}
		}

		public int PingPong
		{
			get => this._jsonNode["ping_pong"]?.GetValue<int>() ?? 540;
			set
			{
				if(this.PingPong != value)
				{
					this._jsonNode["ping_pong"] = value;
				}
			}
		}

		public List<string> SubscribableChannels
		{
			get
			{
				// The list is rebuilt on every read, so adding to it leaves the node unchanged;
				// assign it back to store changes.
				List<string> chnls = new List<string>();
				JsonArray arr = null;

				// A JSON array is read element by element. A comma string, which is what the setter
				// writes, is split on commas.
				if(this._jsonNode["subscribable"] is JsonArray)
				{
					arr = this._jsonNode["subscribable"]?.AsArray();
				}

				if(arr != null)
				{
					foreach(JsonNode channel in arr)
					{
						string val = channel.GetValue<string>();
						chnls.Add(val);
					}
				}

				else if(this._jsonNode["subscribable"] is JsonValue sval && sval.TryGetValue<string>(out string joined))
				{
					chnls.AddRange(joined.Split(new[] { ',' }, System.StringSplitOptions.RemoveEmptyEntries));
				}

				return chnls;
			}
			set
			{
				// Joins names with commas, so ["a","b"] becomes "a,b" and an empty list becomes
				// ""; a name containing a comma comes back as two names.
				string v = "";
				foreach(string str in value)
				{
					if(v != "")
					{
						v += ",";
					}
					v += str;
				}

				this._jsonNode["subscribable"] = v;
			}
		}

		public bool IsOpen
		{
			get => _isOpen;
			set => _isOpen = value;
		}
	}
}
