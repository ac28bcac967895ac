/*
 * Models six waterfall items, each with enabled and feature flags and a setting string. The
 * control parses each item from a serialized copy of its sub-object, so edits stay in the item
 * until ToJsonString copies every item's root back under its key and serializes the whole node.
 */
using solmetix.Utilities;

namespace solmetix.Iris
{
	public class WaterfallItem : JsonInfoExt
	{
		public WaterfallItem(string jstr = null) : base(jstr)
		{
		}

		public bool Enabled
		{
			// Missing or JSON null keys read as false here and in Feature, and as an empty string
			// in Setting.
			get => this._jsonNode["enabled"]?.GetValue<bool>() ?? false;
			set
			{
				if(this.Enabled != value)
				{
					this._jsonNode["enabled"] = value;
				}
			}
		}

		public bool Feature
		{
			get => this._jsonNode["feature"]?.GetValue<bool>() ?? false;
			set
			{
				if(this.Feature != value)
				{
					this._jsonNode["feature"] = value;
				}
			}
		}

		public string Setting
		{
			get => this._jsonNode["setting"]?.GetValue<string>() ?? "";
			set
			{
				if(this.Setting != value)
				{
					this._jsonNode["setting"] = value;
				}
			}
		}
	}

	public class PolicyWaterfallControl : JsonInfoExt
	{
		public PolicyWaterfallControl(string jstr = null) : base(jstr)
		{
			// An entry missing from the input passes null to the item's constructor.
			PerformanceArch = new WaterfallItem(_jsonNode?["performance_arch"]?.ToJsonString());
			PerformanceFps = new WaterfallItem(_jsonNode?["performance_fps"]?.ToJsonString());
			PerformanceH265 = new WaterfallItem(_jsonNode?["performance_h265"]?.ToJsonString());
			PerformanceIndicator = new WaterfallItem(_jsonNode?["performance_indicator"]?.ToJsonString());
			PerformanceRelay = new WaterfallItem(_jsonNode?["performance_relay"]?.ToJsonString());
			PerformanceStun = new WaterfallItem(_jsonNode?["performance_stun"]?.ToJsonString());
		}

		public WaterfallItem PerformanceArch { get; set; }
		public WaterfallItem PerformanceFps { get; set; }
		public WaterfallItem PerformanceH265 { get; set; }
		public WaterfallItem PerformanceIndicator { get; set; }
		public WaterfallItem PerformanceRelay { get; set; }
		public WaterfallItem PerformanceStun { get; set; }

		public override string ToJsonString()
		{
			// All six keys are assigned on each call, including ones absent from the input; every
			// property must be non-null here because GetRoot is called on it.
			_jsonNode["performance_arch"] = PerformanceArch.GetRoot();
			_jsonNode["performance_fps"] = PerformanceFps.GetRoot();
			_jsonNode["performance_h265"] = PerformanceH265.GetRoot();
			_jsonNode["performance_indicator"] = PerformanceIndicator.GetRoot();
			_jsonNode["performance_relay"] = PerformanceRelay.GetRoot();
			_jsonNode["performance_stun"] = PerformanceStun.GetRoot();

			return base.ToJsonString();
		}
	}
}
