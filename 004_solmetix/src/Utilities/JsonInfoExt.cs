using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace solmetix.Utilities
{
    /// <summary>
    /// Base of the JSON models. The parsed root is kept in _jsonNode; text that is empty or not
    /// JSON (or a null node) leaves an empty object there and IsDataValid false, so the models'
    /// setters can still write into it.
    /// </summary>
    public class JsonInfoExt
    {
        protected JsonNode _jsonNode;

        /// <summary>
        /// A JSON object of the key-value pairs; an empty one for null.
        /// </summary>
        public static JsonObject FromKeyValues(Dictionary<string, object> keyValues)
        {
            return keyValues == null ? new JsonObject() : System.Text.Json.JsonSerializer.SerializeToNode(keyValues) as JsonObject;
        }

        public bool IsDataValid { get; private set; }

        public JsonInfoExt(string jstr)
        {
            if (!string.IsNullOrEmpty(jstr))
            {
                try
                {
                    _jsonNode = JsonNode.Parse(jstr);
                }
                catch (JsonException)
                {
                    _jsonNode = null;
                }
            }
            IsDataValid = _jsonNode != null;
            _jsonNode ??= new JsonObject();
        }

        public JsonInfoExt(JsonNode jNode)
        {
            IsDataValid = jNode != null;
            _jsonNode = jNode ?? new JsonObject();
        }

        public JsonNode GetRoot()
        {
            return _jsonNode;
        }

        public virtual string ToJsonString()
        {
            return _jsonNode.ToJsonString();
        }

        #region readers
        // Each reader gives defaultValue when the node is missing, null or of another JSON type.
        // Numbers are read from their JSON text, so values parsed and values set in code read alike.

        public bool GetBooleanValue(JsonNode node, bool defaultValue = false)
        {
            if (node is JsonValue value)
            {
                switch (value.GetValueKind())
                {
                    case JsonValueKind.True:
                        return true;
                    case JsonValueKind.False:
                        return false;
                }
            }
            return defaultValue;
        }

        public long GetInt64Value(JsonNode node, long defaultValue = 0)
        {
            if (node is JsonValue value && value.GetValueKind() == JsonValueKind.Number &&
                long.TryParse(value.ToJsonString(), NumberStyles.Integer, CultureInfo.InvariantCulture, out long result))
                return result;
            return defaultValue;
        }

        public ulong GetUInt64Value(JsonNode node, ulong defaultValue = 0)
        {
            if (node is JsonValue value && value.GetValueKind() == JsonValueKind.Number &&
                ulong.TryParse(value.ToJsonString(), NumberStyles.Integer, CultureInfo.InvariantCulture, out ulong result))
                return result;
            return defaultValue;
        }

        public string GetStringValue(JsonNode node, string defaultValue = null)
        {
            if (node is JsonValue value && value.GetValueKind() == JsonValueKind.String &&
                value.TryGetValue(out string result))
                return result;
            return defaultValue;
        }
        #endregion
    }
}
