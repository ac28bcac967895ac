using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Cloud
{
    /// <summary>
    /// Class to hold the different data entries for the session settings.
    /// </summary>
    public class SessionControl : JsonInfoExt
    {
        /// <summary>
        /// Constructor to translate a JsonNode into the settings.
        /// </summary>
        public SessionControl(JsonNode jnode) : base(jnode) { }

        /// <summary>
        /// A setting that keeps track of the last modification.
        /// </summary>
        public uint LastUpdated { get; set; }
        /// <summary>
        /// An entry of the max duration scraped from the json node via a nullable integer.
        /// </summary>
        public int? MaxDuration
        {
            // Yields null when the node or the key is missing; a value that is not a JSON number
            // fitting an int makes GetValue throw.
            get => this._jsonNode?["max_duration"]?.GetValue<int>();
            // Setting requires a non-null node. Assigning null stores a JSON null under the key
            // rather than removing it.
            set => this._jsonNode["max_duration"] = value;
        }
        /// <summary>
        /// An entry of the initial message obtained from de json node via a nullable string.
        /// </summary>
        public string InitialMessage
        {
            // Yields null when the node or key is missing; a non-string value makes GetValue
            // throw.
            get => this._jsonNode?["initial_message"]?.GetValue<string>();
            set => this._jsonNode["initial_message"] = value;
        }
        /// <summary>
        /// An entry of the warning time left from the json node via a nullable integer.
        /// </summary>
        public int? WarningTimeLeft
        {
            // Same null and type rules as MaxDuration.
            get => this._jsonNode?["warn_time_left"]?.GetValue<int>();
            set => this._jsonNode["warn_time_left"] = value;
        }
        /// <summary>
        /// An entry of the warning message coming from the json node via a nullable string.
        /// </summary>
        public string WarningMessage
        {
            // Same null and type rules as InitialMessage.
            get => this._jsonNode?["warning_message"]?.GetValue<string>();
            set => this._jsonNode["warning_message"] = value;
        }
    }
}
