/*
 * Maps session-interface v4 options from JSON to integers: two flags read -1 when missing, and the
 * theme and view strings map to small codes, with -1 for unrecognised text. The view codes 1 and 2
 * match NewTabMode's values.
 */
using System;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Iris
{
	public class SessionInterfaceV4Options : JsonInfoExt
	{
		public enum NewTabMode
		{
			NewWindow = 1,
			NewTab = 2
		}

		public SessionInterfaceV4Options(string jstr = null) : base(jstr)
		{

		}

		public int Enabled
		{
			get
			{
				if (this._jsonNode["enabled"] == null)
				{
					return -1;
				}
				return GetBooleanValue(this._jsonNode["enabled"]) ? 1 : 0;
			}
			set
			{
				// Stores the number as given; -1 is written as -1, not removed.
				this._jsonNode["enabled"] = value;
			}
		}

		public int Visibility
		{
			get
			{
				if(this._jsonNode["visibility"] == null)
				{
					return -1;
				}
				return GetBooleanValue(this._jsonNode["visibility"]) ? 1 : 0;
			}
			set 
			{
				this._jsonNode["visibility"] = value;
			}
		}

		public int Theme
		{
			get
			{
				string val = GetStringValue(this._jsonNode["default_theme"], string.Empty);
				// Matching ignores case, so "Dark" yields 2, while an unrecognised value such as
				// an empty string yields -1.
				if (val.ToLower().Equals("light", StringComparison.OrdinalIgnoreCase))
				{
					return 1;
				}
				else if (val.ToLower().Equals("dark", StringComparison.OrdinalIgnoreCase))
				{
					return 2;
				}
				else if (val.ToLower().Equals("auto", StringComparison.OrdinalIgnoreCase))
				{
					return 3;
				}
				else
				{
					return -1;
				}
			}
			set
			{
				// Stored as the text the getter reads; any other number clears it.
				this._jsonNode["default_theme"] = value switch { 1 => "light", 2 => "dark", 3 => "auto", _ => null };
			}
		}

		public int View
		{
			get
			{
				string val = GetStringValue(this._jsonNode["default_view"], string.Empty);
				if (val.ToLower().Equals("window", StringComparison.OrdinalIgnoreCase))
				{
					return 1;
				}
				if (val.ToLower().Equals("tab", StringComparison.OrdinalIgnoreCase))
				{
					return 2;
				}
				else
				{
					return -1;
				}
			}
			set
			{
				// Numbers other than 1 and 2, including -1, store JSON null under the key rather
				// than removing it.
				this._jsonNode["default_view"] = value switch { 1 => "window", 2 => "tab", _ => null };
			}
		}
	}
}
