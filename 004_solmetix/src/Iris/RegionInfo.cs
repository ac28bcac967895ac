/*
 * Reads a region list document and turns it into per-region records from which service host names
 * can be looked up. Top-level scalars such as app_version are read and written straight through
 * the underlying JSON node. The regions array is copied once, at construction, into a dictionary
 * of RegionData keyed by region code. Each RegionData wraps its fqdn object in an FQDN whose
 * properties give the host for each service. GetWebUrl searches that dictionary to pick a region's
 * web or SOS host and can prefix a scheme.
 */
using System.Collections.Generic;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Iris {
    public class RegionInfo : JsonInfoExt {
        /// <summary>
        /// Key names shared by the outer class and its nested types: the first group are top-level
        /// keys, and the rest belong to a region entry or its fqdn object.
        /// </summary>
        public const string JsonTagAppVersion = "app_version";
        public const string JsonTagInfraGen = "infra_generation";
        public const string JsonTagRegions = "regions";
        public const string JsonTagServiceSource = "service_source";

        public const string JsonTagRegionCode = "region_code";
        public const string JsonTagRegionName = "region_name";
        public const string JsonTagFQDN = "fqdn";
        public const string JsonTagApi = "api";
        public const string JsonTagApiWebSocket = "api_websocket";
        public const string JsonTagLog = "log";
        public const string JsonTagTrackingApi = "tracking_api";
        public const string JsonTagTrackingCas = "tracking_cas";
        public const string JsonTagWeb = "web";
        public const string JsonTagWebSos = "web_sos";

        public RegionInfo(string? jstr = null) : base(jstr) { CreateNodes(); }

        // Properties //
        public string AppVersion
        {
            get
            {
                // Returns null when the node or the key is missing.
                return _jsonNode?[JsonTagAppVersion]?.GetValue<string>();
            }
            set
            {
                _jsonNode[JsonTagAppVersion] = value;
            }
        }

        public int? InfraGen
        {
            get
            {
                // Nullable result, so a missing key gives null rather than 0.
                return _jsonNode?[JsonTagInfraGen]?.GetValue<int>();
            }
            set
            {
                _jsonNode[JsonTagInfraGen] = value;
            }
        }

        public string ServiceSource
        {
            get
            {
                return _jsonNode?[JsonTagServiceSource]?.GetValue<string>();
            }
            set
            {
                _jsonNode[JsonTagServiceSource] = value;
            }
        }


        /// <summary>
        /// Filled only by CreateNodes during construction.
        /// </summary>
        public Dictionary<string, RegionData> Regions { get; set; }

        /// <summary>
        /// Region codes must be unique, because Dictionary.Add throws on a repeated key. An entry
        /// without region_code is stored under the empty string, so two such entries also throw.
        /// </summary>
        private void CreateNodes()
        {
            Regions = new Dictionary<string, RegionData>(); 
            if (_jsonNode?[JsonTagRegions] != null)
            {
                JsonArray regionsArray = _jsonNode[JsonTagRegions].AsArray();
                foreach (JsonNode region in regionsArray)
                {
                    RegionData data = new RegionData(region);
                    Regions.Add(data.Code, data);
                } 
            }
        }

        /// <summary>
        /// Matches the region code without regard to case, so "us" finds a key stored as "US". The
        /// dictionary itself compares keys case-sensitively, so an indexer lookup would miss such a
        /// match, and the entries are scanned instead.
        /// </summary>
        public string GetWebUrl(string regionCode, bool isSos, bool startsWithProtocol = true)
        {
            string url = string.Empty;

            foreach (KeyValuePair<string, RegionData> region in Regions)
            {
                if (region.Key.Equals(regionCode, System.StringComparison.OrdinalIgnoreCase))
                {
                    if (isSos)
                        url = region.Value.FQDNInfo?.WebSos ?? "";
                    else
                        url = region.Value.FQDNInfo?.Web ?? "";

                    break;
                }
            }

            if (!url.StartsWith("http") && startsWithProtocol)
                url = "http://" + url;

            return url;
        }

        public class RegionData : JsonInfoExt
        {
            /// <summary>
            /// The fqdn wrapper is built straight away, so FQDNInfo is set even when the region has
            /// no fqdn key.
            /// </summary>
            public RegionData(JsonNode jsonNode) : base(jsonNode)
            {
                CreateNodes();
            }

            // Properties //
            public string Code
            {
                get
                {
                    // Falls back to an empty string, unlike the top-level getters, which return
                    // null.
                    return _jsonNode?[JsonTagRegionCode]?.GetValue<string>() ?? ""; ;
                }
                set
                {
                    _jsonNode[JsonTagRegionCode] = value;
                }
            }

            public string Name
            {
                get
                {
                    return _jsonNode?[JsonTagRegionName]?.GetValue<string>() ?? ""; ;
                }
                set
                {
                    _jsonNode[JsonTagRegionName] = value;
                }
            }

            public FQDN FQDNInfo { get; set; }

            private void CreateNodes()
            {
                FQDNInfo = new FQDN(_jsonNode?[JsonTagFQDN]);
            }

            /// <summary>
            /// Each getter returns null when its key is absent or when the region had no fqdn
            /// object.
            /// </summary>
            public class FQDN : JsonInfoExt
            {
                public FQDN(JsonNode jsonNode) : base(jsonNode)
                {
                }

                // Properties //
                public string API
                {
                    get
                    {
                        return _jsonNode?[JsonTagApi]?.GetValue<string>();
                    }
                    set
                    {
                        _jsonNode[JsonTagApi] = value;
                    }
                }

                public string APIWebSocket
                {
                    get
                    {
                        return _jsonNode?[JsonTagApiWebSocket]?.GetValue<string>();
                    }
                    set
                    {
                        _jsonNode[JsonTagApiWebSocket] = value;
                    }
                }

                public string Log
                {
                    get
                    {
                        return _jsonNode?[JsonTagLog]?.GetValue<string>();
                    }
                    set
                    {
                        _jsonNode[JsonTagLog] = value;
                    }
                }

                public string TrackingApi
                {
                    get
                    {
                        return _jsonNode?[JsonTagTrackingApi]?.GetValue<string>();
                    }
                    set
                    {
                        _jsonNode[JsonTagTrackingApi] = value;
                    }
                }

                public string TrackingCas
                {
                    get
                    {
                        return _jsonNode?[JsonTagTrackingCas]?.GetValue<string>();
                    }
                    set
                    {
                        _jsonNode[JsonTagTrackingCas] = value;
                    }
                }

                public string Web
                {
                    get
                    {
                        return _jsonNode?[JsonTagWeb]?.GetValue<string>();
                    }
                    set
                    {
                        _jsonNode[JsonTagWeb] = value;
                    }
                }

                public string WebSos
                {
                    get
                    {
                        return _jsonNode?[JsonTagWebSos]?.GetValue<string>();
                    }
                    set
                    {
                        _jsonNode[JsonTagWebSos] = value;
                    }
                }
            }
        }
    }
}
