using System.Collections.Generic;
using System.Linq;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.ViewModel
{
    /// <summary>
    /// One item of the menu JSON a background task sends the hub (MenuItemsForTab / ForHome /
    /// ForAccount, built in DashboardTask.PagesAndMenus.cs): "description", "action", "foreground_action", "icon",
    /// "pure_icon", "checked" and "submenu" (an array of the same).
    /// </summary>
    public class JsonMenuItem : JsonInfoExt
    {
        public JsonMenuItem(JsonNode node) : base(node) { }

        public string Description => _jsonNode?["description"]?.GetValue<string>();
        /// <summary>An action the owning background task runs (sent back to it).</summary>
        public string Action => _jsonNode?["action"]?.GetValue<string>();
        /// <summary>An action the hub runs itself.</summary>
        public string ForegroundAction => _jsonNode?["foreground_action"]?.GetValue<string>();
        public string Icon => _jsonNode?["icon"]?.GetValue<string>();
        /// <summary>An icon-only item (no text).</summary>
        public bool PureIcon => GetBooleanValue(_jsonNode?["pure_icon"], false);
        /// <summary>The background task marks a checked item with the number 1.</summary>
        public bool Checked => GetInt64Value(_jsonNode?["checked"]) != 0;
        public List<JsonMenuItem> Submenus =>
            (_jsonNode?["submenu"] as JsonArray)?.Select(n => new JsonMenuItem(n)).ToList() ?? new List<JsonMenuItem>();
    }
}
