/*
 * Keeps a list of feature id/flag pairs and embeds it as JSON in a key=value report.
 * UpdateFeatureFlag adds an entry the first time an id is seen. It then overwrites that entry's
 * flag with a value normalized for the feature's group. An unknown id still gets an entry, with
 * flag 0, but the method returns false. PackReport serializes the list under ftu, URL-encoded
 * unless debugging. Setting V34_TRANSITION switches NoTargetStreamer on, after which PackReport
 * emits only the type and the feature list. Reset clears the list but keeps NoTargetStreamer and
 * the endpoint properties.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Web;
using System.Windows.Documents;
using solmetix.Log;

namespace solmetix.Sessions.Kibana
{
    public class FeatureReport : IKibanaReport
    {
        /// <summary>
        /// System.Text.Json writes one object per entry from its public properties, with flag
        /// renamed by the attribute: Feature(5, 1) serializes as {"id":5,"flg":1}.
        /// </summary>
        public class Feature
        {
            public int id { get; set; }

            [JsonPropertyName("flg")]
            public int flag { get; set; }

            public Feature(int id, int flag = 0)
            {
                this.id = id;
                this.flag = flag;
            }
        }

        public class FeatureList
        {
            public List<Feature> Table = new List<Feature>();
        }

        // IKibanaReport Impl.
        public KIBANA_OS SrsPlatform { get; set; }
        public string SrsId { get; set; } = string.Empty;
        public string SrsVersion { get; set; } = string.Empty;
        public string SrsOSVersion { get; set; } = string.Empty;
        public KIBANA_SRS_TYPE SrsType { get; set; }
        /// <summary>
        /// Set to true only by the V34_TRANSITION case of UpdateFeatureFlag. Nothing in this class
        /// sets it back to false, Reset included.
        /// </summary>
        public bool NoTargetStreamer { get; set; }

        // Just clear the feature list.
        public void Reset() { _features.Clear(); }

        // false if failed.
        public bool UpdateFeatureFlag(KIBANA_FEATURE_ID id, int flag, bool isDefault = false)
        {
            bool isSupported = true;
            int tmpFlag = 0; // multi-feature-status.

            // The existence check keeps at most one entry per id, so the write at the end of the
            // method touches a single entry.
            if (_features.Exists(x => x.id == (int)id) == false)
            {
                var tmp = new Feature((int)id);
                _features.Add(tmp);
            }

            switch (id)
            {
                // one-click features.
                case KIBANA_FEATURE_ID.LOCK_KB_MOUSE:
                case KIBANA_FEATURE_ID.BLANK_SCREEN:
                case KIBANA_FEATURE_ID.REMAP_CMD_CTRL:
                    // Any positive flag becomes 1, and zero or negative becomes 0; isDefault
                    // forces 0. For example, flag 3 stores 1.
                    tmpFlag = isDefault == true ? 0 : ((flag > 0) ? 1 : 0);
                    break;

                // overlapping features.
                case KIBANA_FEATURE_ID.ANNOTATION_PEN:
                case KIBANA_FEATURE_ID.ANNOTATION_LASER_POINTER:
                case KIBANA_FEATURE_ID.VOICE_CALL:
                case KIBANA_FEATURE_ID.SHARE_MY_DESKTOP:
                    // tmpFlag is still 0 here, so this yields the same 0 or 1 as the one-click
                    // group.
                    tmpFlag += isDefault == true ? 0 : ((flag > 0) ? 1 : 0);
                    break;
                case KIBANA_FEATURE_ID.AUDIO_QUALITY:
                    // When isDefault is set, tmpFlag stays 0.
                    if (isDefault == true)
                    {
                        var tmp = KibanaReportHelper.ConvertAudioQualityType(flag);
                    }
                    else
                    {
                        // Casting the int to the enum and back leaves the number unchanged, so the
                        // stored flag equals the given flag.
                        tmpFlag = (int)KibanaReportHelper.ConvertAudioQualityType(flag);
                    }
                    break;

                case KIBANA_FEATURE_ID.REMOTE_STYLUS:
                case KIBANA_FEATURE_ID.CLIPBOARD_SYNC:
                case KIBANA_FEATURE_ID.FULL_CONTROL:
                case KIBANA_FEATURE_ID.APP_FRAMEWORK:
                case KIBANA_FEATURE_ID.SESSION_INTERFACE:
                case KIBANA_FEATURE_ID.SESSION_START_PLACE:
                case KIBANA_FEATURE_ID.THEME:

                    // These features store the caller's value as given, or 0 for a default update.
                    tmpFlag = isDefault == true ? 0 : flag;
                    break;

                case KIBANA_FEATURE_ID.WEB_CONSOLE_BUTTON:
                    // Ignores isDefault and always stores 0 or 1.
                    tmpFlag = (flag > 0) ? 1 : 0;
                    break;

                case KIBANA_FEATURE_ID.V34_TRANSITION:
                    // Stores the flag unchanged even for a default update, and switches PackReport
                    // to its short form.
                    tmpFlag = flag;
                    NoTargetStreamer = true;
                    break;

                // list undefined ids.
                default:
                    // The entry added above stays in the list, and the write below sets its flag
                    // to 0, replacing any earlier value.
                    isSupported = false;
                    break;
            }

            // Applies the normalized value to the matching entry.
            _features.Where(w => w.id == (int)id).ToList().ForEach(s => s.flag = tmpFlag);

            return isSupported;
        }

        private string PackFeatureReport()
        {
            string featureReport = string.Empty;
            // An empty list gives an empty string rather than "[]", so the report ends with a bare
            // "ftu=".
            if (_features.Count == 0) return featureReport;

            featureReport = JsonSerializer.Serialize(_features);

            return featureReport;
        }

        // [for debug] generate debugging-friendly messages.
        // true: to debug. false: to kibana.
        public string PackReport(bool dbg = false)
        {
            // Serialized once and reused by whichever of the three format branches applies.
            string features = PackFeatureReport();

            // Backend just want this Report for TransitionToV34. 
            if (NoTargetStreamer == true)
            {
                // Short form with only the report type and the feature list. The endpoint identity
                // and SRS type are left out.
                return string.Format("t={0},ftu={1}",
                    (int)KIBANA_REPORT_TYPE.FEATURE,
                    (dbg == true) ? features : HttpUtility.UrlEncode(features)
                    );
            }

            // Full form: report type, endpoint identity, SRS type as an integer, then the JSON
            // list. In the non-debug branch, the string fields and the JSON are URL-encoded, so
            // the JSON's commas cannot be read as field separators.
            return (dbg == true) ?
                string.Format("t={0},sid={1},sp={2},sv={3},so={4},st={5},ftu={6}",
                            (int)KIBANA_REPORT_TYPE.FEATURE,
                            SrsId,
                            (int)SrsPlatform,
                            SrsVersion,
                            SrsOSVersion,
                            (int)SrsType,
                            features)
                :
                string.Format("t={0},sid={1},sp={2},sv={3},so={4},st={5},ftu={6}",
                            (int)KIBANA_REPORT_TYPE.FEATURE,
                            HttpUtility.UrlEncode(SrsId),
                            (int)SrsPlatform,
                            HttpUtility.UrlEncode(SrsVersion),
                            HttpUtility.UrlEncode(SrsOSVersion),
                            (int)SrsType,
                            HttpUtility.UrlEncode(features));
        }
        /// <summary>
        /// Owned by this report; only UpdateFeatureFlag adds to it and only Reset empties it.
        /// </summary>
        private List<Feature> _features = new List<Feature>();
    }

}
