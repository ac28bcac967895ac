/*
 * Assembles a performance report from up to four separately filled sections: base session info,
 * user settings, video pipeline details and benchmark figures. Each section is its own
 * IKibanaReport that packs to a comma-separated key=value fragment without a type code. The outer
 * PackReport puts the performance report type code first and then appends each non-null section in
 * a fixed order. The dbg flag is passed down to every section, where it chooses raw strings over
 * URL-encoded ones; Settings and Benchmark hold no free text and ignore it. Benchmark keeps
 * counters that Reset returns to zero.
 */
using System;
using System.Web;

namespace solmetix.Sessions.Kibana
{
    public class PerformanceReport : IKibanaReport
    {
        /// <summary>
        /// The state of one option in the report (the o* fields); the numbers are not in the tree
        /// (this build's: not set -1, off 0, on 1).
        /// </summary>
        public enum OPTION_SUBLEVEL
        {
            NOT_SET = -1,
            OFF = 0,
            ON = 1,
        }

        /// <summary>The report's result code (cer); 0 is success.</summary>
        public enum PERFORMANCE_ERROR_CODE
        {
            SUCCESS = 0,
        }

        /// <summary>
        /// Session and Srs identity section; its strings are URL-encoded outside debug mode because
        /// a comma or equals sign inside them would otherwise split the field list.
        /// </summary>
        public class BaseInfo : IKibanaReport
        {
            public UInt64 SessionID { get; set; }
            public KIBANA_OS SrsPlatform { get; set; }
            public KIBANA_SRS_TYPE SrsType { get; set; }
            public string SrsId { get; set; } = string.Empty;
            public string SrsPublicIP { get; set; } = string.Empty;
            public string SrsVersion { get; set; } = string.Empty;
            public string SrsOSVersion { get; set; } = string.Empty;
      
            public KIBANA_CONNECTION_TYPE ConnectionType { get; set; }
            private string _relayHost = string.Empty;
            public string RelayHost { 
                get => _relayHost; 
                // The setter stores the result of ParseFQDNToIPAddress, not the assigned value, so
                // reading RelayHost back can differ from what was written; the backing field
                // starts empty rather than null.
                set => _relayHost = solmetix.Utilities.StringOperation.ParseFQDNToIPAddress(value); 
            }

            public int TeamId { get; set; }
            public int TeamType { get; set; }

            public string PackReport(bool dbg = false)
            {
                if (dbg)
                {
                    return $"ssi={SessionID}," +
                           $"sid={SrsId}," +
                           $"sip={SrsPublicIP}," +
                           $"sp={(int)SrsPlatform}," +
                           $"st={(int)SrsType}," +
                           $"sv={SrsVersion}," +
                           $"so={SrsOSVersion}," +
                           $"ct={(int)ConnectionType}," +
                           $"r={RelayHost}";
                }
                else
                {
                    // HttpUtility.UrlEncode escapes separators and spaces, e.g. an SrsVersion of
                    // "1.2 beta,x" becomes "1.2+beta%2cx", so the fragment stays parseable as
                    // comma-separated pairs.
                    return $"ssi={SessionID}," +
                           $"sid={HttpUtility.UrlEncode(SrsId)}," +
                           $"sip={HttpUtility.UrlEncode(SrsPublicIP)}," +
                           $"sp={(int)SrsPlatform}," +
                           $"st={(int)SrsType}," +
                           $"sv={HttpUtility.UrlEncode(SrsVersion)}," +
                           $"so={HttpUtility.UrlEncode(SrsOSVersion)}," +
                           $"ct={(int)ConnectionType}," +
                           $"r={HttpUtility.UrlEncode(RelayHost)}";
                }
            }
        }

        /// <summary>
        /// The seven Option* fields go out by position as o0 to o6, so their order here fixes the
        /// meaning of each key; the values are plain ints with no range check.
        /// </summary>
        public class Settings : IKibanaReport
        {
            public int OptionEnableHardwareOption { get; set; }
            public int OptionEnableH265 { get; set; }
            public int OptionEnableUltraHFps { get; set; }
            public int OptionEnableProfile { get; set; }
            public int OptionEnablePremiumRelay { get; set; }
            public int OptionEnableQUIC { get; set; }
            public int OptionEnableIndicator { get; set; }
            public UInt32 ProfileType { get; set; }
            public int FpsSetting { get; set; }
            public int QUICEnabled { get; set; }
            public KIBANA_VIDEO_TYPE VideoType { get; set; }
            /// <summary>
            /// Ignores dbg, because every field is numeric and there is nothing to encode.
            /// </summary>
            public string PackReport(bool dbg = false)
            {
                return $"o0={OptionEnableHardwareOption}," +
                       $"o1={OptionEnableH265}," +
                       $"o2={OptionEnableUltraHFps}," +
                       $"o3={OptionEnableProfile}," +
                       $"o4={OptionEnablePremiumRelay}," +
                       $"o5={OptionEnableQUIC}," +
                       $"o6={OptionEnableIndicator}," +
                       $"opt={ProfileType}," +
                       $"ofp={FpsSetting}," +
                       $"oqc={QUICEnabled}," +
                       $"vt={(int)VideoType}";
            }
        }

        /// <summary>
        /// Pairs the Srs* capture and encoder fields with the Src* decoder and render fields, each
        /// group with its own result code; the four type names are the only free text and are
        /// URL-encoded outside debug.
        /// </summary>
        public class Video : IKibanaReport
        {
            public string SrsCaptureType { get; set; } = string.Empty;
            public string SrsEncoderType { get; set; } = string.Empty;
            public int SrsResultCode { get; set; }

            public int SrcSupportH265 { get; set; }
            public string SrcDecoderType { get; set; } = string.Empty;
            public string SrcRenderType { get; set; } = string.Empty;
            public int SrcResultCode { get; set; }

            public string PackReport(bool dbg = false)
            {
                if(dbg){
                    return  $"sct={SrsCaptureType}," +
                            $"set={SrsEncoderType}," +
                            $"ser={SrsResultCode}," +
                            $"cdt={SrcDecoderType}," +
                            $"crt={SrcRenderType}," +
                            $"c265={SrcSupportH265}," +
                            $"cer={SrcResultCode}";
                }
                else
                {
                    // Output order differs from declaration order: c265 is written after the two
                    // Src type names, just before cer.
                    return  $"sct={HttpUtility.UrlEncode(SrsCaptureType)}," +
                            $"set={HttpUtility.UrlEncode(SrsEncoderType)}," +
                            $"ser={SrsResultCode}," +
                            $"cdt={HttpUtility.UrlEncode(SrcDecoderType)}," +
                            $"crt={HttpUtility.UrlEncode(SrcRenderType)}," +
                            $"c265={SrcSupportH265}," +
                            $"cer={SrcResultCode}";
                }
            }
        }

        /// <summary>
        /// Holds averaged session measurements plus one switch flag per FEATURE_ITEM_SWITCHED
        /// entry; MAX is the count sentinel (3, after TMM, PROFILE and FPS at 0 to 2) and sizes the
        /// array.
        /// </summary>
        public class Benchmark : IKibanaReport
        {
            public enum FEATURE_ITEM_SWITCHED
            {
                TMM,
                PROFILE,
                FPS,
                MAX
            }

            public int[] FeatureItemSwitched { get; set; } = new int[(int)FEATURE_ITEM_SWITCHED.MAX];
            public double FpsAverage { get; set; }
            public double BandwidthAverage { get; set; }
            public double Ping { get; set; }
            public double Rtt { get; set; }
            public long Duration { get; set; }
            public int Overlap { get; set; }
            public UInt32 ResolutionW { get; set; }
            public UInt32 ResolutionH { get; set; }

            public Benchmark()
            {
                Reset();
            }

            public void Reset()
            {
                FpsAverage = 0;
                BandwidthAverage = 0;
                Ping = 0;
                Rtt = 0;
                Duration = 0;
                Overlap = 0;
                ResolutionW = 0;
                ResolutionH = 0;
                // Clears the first MAX slots, which is the whole array as it is constructed.
                Array.Clear(FeatureItemSwitched, 0, (int)FEATURE_ITEM_SWITCHED.MAX);
            }

            public void SetFeatureItemSwitched(FEATURE_ITEM_SWITCHED item, int flag)
            {
                // Passing MAX indexes one past the end and throws IndexOutOfRangeException;
                // repeated calls for the same item overwrite the flag.
                FeatureItemSwitched[(int)item] = flag;
            }

            public string PackReport(bool dbg = false)
            {
                // Doubles use the invariant culture with two decimals, so 59.996 prints as 60.00
                // with a dot even where the current culture uses a comma, which would otherwise
                // collide with the field separator.
                return FormattableString.Invariant($"fps={FpsAverage:0.00},") +
                    FormattableString.Invariant($"bw={BandwidthAverage:0.00},") +
                    FormattableString.Invariant($"ping={Ping:0.00},") +
                    FormattableString.Invariant($"rt={Rtt:0.00},") +
                    $"d={Duration}," +
                    $"ol={Overlap}," +
                    $"w={ResolutionW}," +
                    $"h={ResolutionH}," +
                    $"tmm={FeatureItemSwitched[(int)FEATURE_ITEM_SWITCHED.TMM]},"+
                    $"ps={FeatureItemSwitched[(int)FEATURE_ITEM_SWITCHED.PROFILE]}," +
                    $"fs={FeatureItemSwitched[(int)FEATURE_ITEM_SWITCHED.FPS]}";
            }
        }

        /// <summary>
        /// Any section may be null; PackReport then leaves out its keys entirely instead of writing
        /// empty values.
        /// </summary>
        private BaseInfo _baseInfo;
        private Settings _settings;
        private Video _video;
        private Benchmark _benchmark;

        public PerformanceReport(BaseInfo baseinfo, Settings settings, Video video, Benchmark benchmark)
        {
            _baseInfo = baseinfo;
            _settings = settings;
            _video = video;
            _benchmark = benchmark;
        }

        public string PackReport(bool dbg = false)
        {
            // The type code always comes first and each present section adds its own leading
            // comma, so the line never ends with a separator; with only settings and benchmark set
            // the output runs t=..,o0=..,...,vt=..,fps=..,...,fs=..
            string rtn = $"t={(int)KIBANA_REPORT_TYPE.PERFORMANCE_REPORT}";

            if (_baseInfo != null)
            {
                rtn += $",{_baseInfo.PackReport(dbg)}";
            }

            if (_settings != null)
            {
                rtn += $",{_settings.PackReport(dbg)}";
            }

            if (_video != null)
            {
                rtn += $",{_video.PackReport(dbg)}";
            }

            if (_benchmark != null)
            {
                rtn += $",{_benchmark.PackReport(dbg)}";
            }
            return rtn;
        }
    }
}
