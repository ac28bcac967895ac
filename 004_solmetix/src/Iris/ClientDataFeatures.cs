/*
 * Wraps a client's feature JSON, splitting it into four team records, an integration record and a
 * feature list, and answers questions about what the client may use. Both constructors hand the
 * JSON to the base class, then parse each named child into its own typed wrapper. ToJsonString
 * writes those wrappers back into the shared node and also builds a fresh string from them. Most
 * checks read one flag from the business team and one from the support team, choosing the
 * Sos-suffixed flag when isSrsSOS is set, and then let IsSupportedByTeam pick between them by team
 * code. Numeric settings go through GetValueByTeam instead, which also requires each team to be
 * permitted.
 */
using System.Text.Json;
using System.Text.Json.Nodes;
using solmetix.Common;
using solmetix.Utilities;
using static solmetix.ViewModel.SessionPreference.AudioQuality;

namespace solmetix.Iris
{
    /// <summary>
    /// _jsonNode comes from JsonInfoExt and is the node that both constructors pass to the base and
    /// that CreateNodes reads. The Classroom and RMM teams are read only by IsTeamPermitted and
    /// ToJsonString, and the Classroom team also by SaveTeamIDs2Registry.
    /// </summary>
    public class ClientDataFeatures : JsonInfoExt
    {
        /// <summary>
        /// The team's privilege as this client knows it (a trial started from a session); null
        /// until one is known.
        /// </summary>
        public TeamPrivilege? Privilage { get; set; }

        /// <summary>
        /// CreateNodes must run after the base constructor has set _jsonNode, because every typed
        /// property is assigned only there and each check dereferences them.
        /// </summary>
        public ClientDataFeatures(JsonNode jNode):base(jNode)
        {
            CreateNodes();
        }

        public ClientDataFeatures(string jstr = null):base(jstr)
        {
            CreateNodes();
        }

        /// <summary>
        /// A missing key yields null through the ?. operator, so the matching wrapper gets a null
        /// string rather than being skipped. Because a wrapper is still constructed, later checks
        /// can read its fields without null tests.
        /// </summary>
        private void CreateNodes()
        {
            BusinessTeam = new TeamInfo(this._jsonNode["business_team"]?.ToJsonString());
            ClassroomTeam = new TeamInfo(this._jsonNode["classroom_team"]?.ToJsonString());
            SupportTeam = new TeamInfo(this._jsonNode["support_team"]?.ToJsonString());
            RMMTeam = new TeamInfo(this._jsonNode["rmm_team"]?.ToJsonString());
            Integration = new IntegrationInfo(this._jsonNode["integration"]?.ToJsonString());
            Features = new FeatureList(this._jsonNode["features"]?.ToJsonString());
        }

        public TeamInfo BusinessTeam { get; private set; }

        public TeamInfo ClassroomTeam { get; private set; }

        public TeamInfo SupportTeam { get; private set; }

        public TeamInfo RMMTeam { get; private set; }

        public IntegrationInfo Integration { get; private set; }

        public FeatureList Features { get; private set; }


        /// <summary>
        /// Each wrapper's root is put back into _jsonNode so that the node reflects edits made
        /// through the typed properties. The returned string, however, is assembled from the six
        /// wrappers alone, so any other top-level keys in _jsonNode are left out of it. Only the
        /// last entry, features, has no trailing comma, so a new entry added after it must add one
        /// to features.
        /// </summary>
        public override string ToJsonString()
        {
            string jstr = "{";
            this._jsonNode["business_team"] = BusinessTeam.GetRoot();
            jstr += $"\"business_team\":{BusinessTeam.ToJsonString()},";

            this._jsonNode["classroom_team"] = ClassroomTeam.GetRoot();
            jstr += $"\"classroom_team\":{ClassroomTeam.ToJsonString()},";

            this._jsonNode["support_team"] = SupportTeam.GetRoot();
            jstr += $"\"support_team\":{SupportTeam.ToJsonString()},";

            this._jsonNode["rmm_team"] = RMMTeam.GetRoot();
            jstr += $"\"rmm_team\":{RMMTeam.ToJsonString()},";

            this._jsonNode["integration"] = Integration.GetRoot();
            jstr += $"\"integration\":{Integration.ToJsonString()},";

            this._jsonNode["features"] = Features.GetRoot();
            jstr += $"\"features\":{Features.ToJsonString()}";

            jstr += "}";

            return jstr;
        }

        /// <summary>
        /// Codes without a team here, including Max, return false. A team passes when its seat is
        /// enabled and its Expiration is anything other than Expired.
        /// </summary>
        public bool IsTeamPermitted(TeamTypeCode tcode)
        {
            TeamInfo teamInfo = null;
            switch (tcode)
            {
                case TeamTypeCode.STB:
                    teamInfo = BusinessTeam;
                    break;
                case TeamTypeCode.SOS:
                    teamInfo = SupportTeam;
                    break;
                case TeamTypeCode.RMM:
                    teamInfo = RMMTeam;
                    break;
                case TeamTypeCode.Classroom:
                    teamInfo = ClassroomTeam;
                    break;
                default:
                    break;
            }

            if (teamInfo == null)
                return false;

            return teamInfo.EnableSeat && teamInfo.Expiration != TeamFeatureExpiration.Expired;
        }

        // The streamer list's checks ask for any team's support, for a computer that is not an
        // SOS session's.
        public bool IsSupportCommandPrompt() => IsSupportCommandPrompt(TeamTypeCode.Max, false);
        public bool IsSupportSSH() => IsSupportSSH(TeamTypeCode.Max, false);
        public bool IsSupportOne2Many() => IsSupportOne2Many(TeamTypeCode.Max, false);
        public bool IsSupportOffSessionFileTransfer() => IsSupportOffSessionFileTransfer(TeamTypeCode.Max, false);

        /// <summary>
        /// This does not check permission; callers pass raw flags. Example with bizValue true and
        /// sosValue false: STB gives true, SOS gives false, Max gives true, and Classroom or RMM
        /// gives false.
        /// </summary>
        private bool IsSupportedByTeam(TeamTypeCode tcode, bool bizValue, bool sosValue)
        {
            switch (tcode)
            {
                case TeamTypeCode.STB:
                    return bizValue;
                case TeamTypeCode.SOS:
                    return sosValue;
                case TeamTypeCode.Max:
                    return (bizValue || sosValue);
                default:
                    return false;
            }
        }

        /// <summary>
        /// The values are combined by bitwise OR, not by taking the larger one. Example: for Max,
        /// with both teams permitted, sosValue 4 and bizValue 1 give 5. A team that is not
        /// permitted adds 0, and any code other than STB, SOS or Max returns 0.
        /// </summary>
        private int GetValueByTeam(TeamTypeCode tcode, int bizValue, int sosValue)
        {
            int ret = 0;
            switch (tcode)
            {
                case TeamTypeCode.STB:
                    if (IsTeamPermitted(TeamTypeCode.STB))
                        ret = bizValue;
                    break;
                case TeamTypeCode.SOS:
                    if (IsTeamPermitted(TeamTypeCode.SOS))
                        ret = sosValue;
                    break;
                case TeamTypeCode.Max:
                    if (IsTeamPermitted(TeamTypeCode.SOS))
                        ret |= sosValue;
                    if (IsTeamPermitted(TeamTypeCode.STB))
                        ret |= bizValue;
                    break;
            }
            return ret;
        }

        /// <summary>
        /// Either the Role or the SosRole field can match. Team permission is not checked, so a
        /// disabled or expired team's role still counts.
        /// </summary>
        public bool IsTeamRole(TeamTypeCode tcode, TeamUserRole role)
        {
            if (tcode == TeamTypeCode.Max || tcode == TeamTypeCode.STB)
            {
                if (BusinessTeam.Role == role || BusinessTeam.SosRole == role)
                    return true;
            }

            if (tcode == TeamTypeCode.Max || tcode == TeamTypeCode.SOS)
            {
                if (SupportTeam.Role == role || SupportTeam.SosRole == role)
                    return true;
            }

            return false;
        }

        /// <summary>
        /// This always asks for Max, so the feature is reported when either team's DeviceRedirect
        /// flag is set.
        /// </summary>
        public bool IsSupportRemoteUsb()
        {
            return IsSupportedByTeam(TeamTypeCode.Max, BusinessTeam.FeatureSet.DeviceRedirect, SupportTeam.FeatureSet.DeviceRedirect);
        }

        /// <summary>
        /// A team qualifies when its ConnectionFps (or ConnectionFpsSos) is 3 or more. Example:
        /// business 5 and support 2 give false for SOS and true for STB or Max.
        /// </summary>
        public bool IsShowUltraHighFps(TeamTypeCode tcode, bool isSrsSOS)
        {
            // Track 'TRUE/FALSE' separately for biz and sos.
            bool[] flags = new bool[2];

            if (isSrsSOS)
            {
                flags[0] = (BusinessTeam.FeatureSet.ConnectionFpsSos >= 3);
                flags[1] = (SupportTeam.FeatureSet.ConnectionFpsSos >= 3);
            }
            else
            {
                flags[0] = (BusinessTeam.FeatureSet.ConnectionFps >= 3);
                flags[1] = (SupportTeam.FeatureSet.ConnectionFps >= 3);
            }

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }

        /// <summary>
        /// This requires exactly 10, unlike the threshold test above, so a value of 12 passes
        /// IsShowUltraHighFps but fails here.
        /// </summary>
        public bool IsShowTurboFps(TeamTypeCode tcode, bool isSrsSOS)
        {
            // Track 'TRUE/FALSE' separately for biz and sos.
            bool[] flags = new bool[2];

            if (isSrsSOS)
            {
                flags[0] = (BusinessTeam.FeatureSet.ConnectionFpsSos == 10);
                flags[1] = (SupportTeam.FeatureSet.ConnectionFpsSos == 10);
            }
            else
            {
                flags[0] = (BusinessTeam.FeatureSet.ConnectionFps == 10);
                flags[1] = (SupportTeam.FeatureSet.ConnectionFps == 10);
            }

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }

        public bool IsSupportMultiMonitor(TeamTypeCode tcode, bool isSrsSOS)
        {
            // Track 'TRUE/FALSE' separately for biz and sos.
            bool[] flags = new bool[2];

            if (isSrsSOS)
            {
                flags[0] = BusinessTeam.FeatureSet.MultiMonitorSos;
                flags[1] = SupportTeam.FeatureSet.MultiMonitorSos;
            }
            else
            {
                flags[0] = BusinessTeam.FeatureSet.MultiMonitor;
                flags[1] = SupportTeam.FeatureSet.MultiMonitor;
            }
            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }
        public bool IsSupportTrueMultiMonitor(TeamTypeCode tcode, bool isSrsSOS)
        {
            // Track 'TRUE/FALSE' separately for biz and sos.
            bool[] flags = new bool[2];

            if (isSrsSOS)
            {
                flags[0] = BusinessTeam.FeatureSet.TrueMultiMonitorSos;
                flags[1] = SupportTeam.FeatureSet.TrueMultiMonitorSos;
            }
            else
            {
                flags[0] = BusinessTeam.FeatureSet.TrueMultiMonitor;
                flags[1] = SupportTeam.FeatureSet.TrueMultiMonitor;
            }
            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }
        /// <summary>
        /// The support flag is used only for an SOS invite when the SOS team is permitted; every
        /// other case returns the business flag.
        /// </summary>
        public bool IsSupportRemoteMic(TeamTypeCode tcode, bool isSrsSOS)
        {
            // When Creating SOS invite then check SupportTeam else BusinessTeam.
            if (isSrsSOS && IsTeamPermitted(TeamTypeCode.SOS))
                return SupportTeam.FeatureSet.RemoteMic;

            return BusinessTeam.FeatureSet.RemoteMic;
        }
        /// <summary>
        /// This uses the same choice as IsSupportRemoteMic: the support flag when isSrsSOS is set
        /// and the SOS team is permitted, otherwise the business flag.
        /// </summary>
        public bool IsSupportRemoteCamera(TeamTypeCode tcode, bool isSrsSOS)
        {
            // When Creating SOS invite then check SupportTeam else BusinessTeam.
            if (isSrsSOS && IsTeamPermitted(TeamTypeCode.SOS))
                return SupportTeam.FeatureSet.RemoteCamera;

            return BusinessTeam.FeatureSet.RemoteCamera;
        }
        /// <summary>
        /// No isSrsSOS parameter exists here, so the RebootSos flags are always read.
        /// </summary>
        public bool IsSupportSosReboot(TeamTypeCode tcode)
        {
            // Track 'TRUE/FALSE' separately for biz and sos.
            bool[] flags = new bool[2];
            flags[0] = BusinessTeam.FeatureSet.RebootSos;
            flags[1] = SupportTeam.FeatureSet.RebootSos;

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }
        /// <summary>
        /// STB permission is required in the final test anyway, so the SOS side reduces to either a
        /// permitted SOS team or a business SosRole of PlusAdmin. The business TeamType must also
        /// equal 5.
        /// </summary>
        public bool IsSupportSosPlus()
        {
            bool isSosPlusMasterUser = (IsTeamPermitted(TeamTypeCode.STB) && BusinessTeam.SosRole == TeamUserRole.PlusAdmin);
            bool isSosTeam = IsTeamPermitted(TeamTypeCode.SOS) || isSosPlusMasterUser;

            return (IsTeamPermitted(TeamTypeCode.STB) && isSosTeam && BusinessTeam.TeamType == 5);
        }
        /// <summary>
        /// This is true for a permitted SOS team, or for a permitted business team whose SosRole is
        /// PlusAdmin.
        /// </summary>
        public bool IsSupportSos()
        {
            bool isSosPlusMasterUser = (IsTeamPermitted(TeamTypeCode.STB) && BusinessTeam.SosRole == TeamUserRole.PlusAdmin);

            return (IsTeamPermitted(TeamTypeCode.SOS) || isSosPlusMasterUser);
        }
        /// <summary>
        /// allowUnattendedSrs is written only when the SOS team is permitted; otherwise the
        /// caller's value is left as it was. The result equals IsTeamPermitted(TeamTypeCode.SOS).
        /// </summary>
        public bool IsSosPageBased(ref bool allowUnattendedSrs)
        {
            bool isSosTeam = false;

            if (IsTeamPermitted(TeamTypeCode.SOS))
            {
                isSosTeam = true;
                allowUnattendedSrs = (IsStbTeamType(SrsStbType.Sos) ||
                    IsStbTeamType(SrsStbType.SosEnterprise) ||
                    IsStbTeamType(SrsStbType.SrsPlus));
            }

            return isSosTeam;
        }
        /// <summary>
        /// Unlike most checks, each team's flag counts here only while that team is permitted.
        /// </summary>
        public bool IsSupportServiceDesk()
        {
            bool flagBiz = IsTeamPermitted(TeamTypeCode.STB) && BusinessTeam.FeatureSet.ServiceDeskSos;
            bool flagSos = IsTeamPermitted(TeamTypeCode.SOS) && SupportTeam.FeatureSet.ServiceDeskSos;

            return (flagBiz || flagSos);
        }
        /// <summary>
        /// This returns false whenever the business team is not permitted, even if its TeamType
        /// matches.
        /// </summary>
        public bool IsStbTeamType(SrsStbType type)
        {
            bool ret = false;

            if (IsTeamPermitted(TeamTypeCode.STB))
            {
                if (BusinessTeam.TeamType == (int)type)
                    ret = true;
            }
            return ret;
        }
        
        /// <summary>
        /// The uint values are cast to int and back, which keeps their bit pattern in the default
        /// unchecked context, so GetValueByTeam's OR still combines the bits. Example: for Max with
        /// both teams permitted, profiles 2 and 8 give 10.
        /// </summary>
        public uint GetVideoProfile(TeamTypeCode tcode, bool isSrsSOS)
        {
            // Track 'IsSrsSOS' flag separately for biz and sos.
            uint[] flags = new uint[2];

            if (isSrsSOS)
            {
                flags[0] = BusinessTeam.FeatureSet.VideoProfileSos;
                flags[1] = SupportTeam.FeatureSet.VideoProfileSos;
            }
            else
            {
                flags[0] = BusinessTeam.FeatureSet.VideoProfile;
                flags[1] = SupportTeam.FeatureSet.VideoProfile;
            }

            return (uint)GetValueByTeam(tcode, (int)flags[0], (int)flags[1]);
        }

        /// <summary>
        /// Only bit 0x02 is tested, so a value of 3 gives true and a value of 1 gives false.
        /// </summary>
        public bool IsSupportH265(TeamTypeCode tcode, bool isSrsSOS)
        {
            // Track 'TRUE/FALSE' separately for biz and sos.
            bool[] flags = new bool[2];

            if (isSrsSOS)
            {
                flags[0] = ((BusinessTeam.FeatureSet.H265Sos & 0x02) == 0x02);
                flags[1] = ((SupportTeam.FeatureSet.H265Sos & 0x02) == 0x02);
            }
            else
            {
                flags[0] = ((BusinessTeam.FeatureSet.H265 & 0x02) == 0x02);
                flags[1] = ((SupportTeam.FeatureSet.H265 & 0x02) == 0x02);
            }

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }

        public bool IsSupportSessionRecording(TeamTypeCode tcode, bool isSrsSOS)
        {
            // Track 'TRUE/FALSE' separately for biz and sos.
            bool[] flags = new bool[2];

            if (isSrsSOS)
            {
                flags[0] = BusinessTeam.FeatureSet.SessionRecordingSos;
                flags[1] = SupportTeam.FeatureSet.SessionRecordingSos;
            }
            else
            {
                flags[0] = BusinessTeam.FeatureSet.SessionRecording;
                flags[1] = SupportTeam.FeatureSet.SessionRecording;
            }

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }
        
        public bool IsSupportPremiumRelay(TeamTypeCode tcode, bool isSrsSOS)
        {
            // Track 'TRUE/FALSE' separately for biz and sos.
            bool[] flags = new bool[2];

            if (isSrsSOS)
            {
                flags[0] = BusinessTeam.FeatureSet.PerformanceRelaySos;
                flags[1] = SupportTeam.FeatureSet.PerformanceRelaySos;
            }
            else
            {
                flags[0] = BusinessTeam.FeatureSet.PerformanceRelay;
                flags[1] = SupportTeam.FeatureSet.PerformanceRelay;
            }

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }
        public bool IsSupportQUIC(TeamTypeCode tcode, bool isSrsSOS)
        {
            // Track 'TRUE/FALSE' separately for biz and sos.
            bool[] flags = new bool[2];

            if (isSrsSOS)
            {
                flags[0] = BusinessTeam.FeatureSet.PerformanceStunSos;
                flags[1] = SupportTeam.FeatureSet.PerformanceStunSos;
            }
            else
            {
                flags[0] = BusinessTeam.FeatureSet.PerformanceStun;
                flags[1] = SupportTeam.FeatureSet.PerformanceStun;
            }

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }
        public bool IsSupportWatermark(TeamTypeCode tcode, bool isSrsSOS)
        {
            // Track 'TRUE/FALSE' separately for biz and sos.
            bool[] flags = new bool[2];

            if (isSrsSOS)
            {
                flags[0] = BusinessTeam.FeatureSet.WatermarkSos;
                flags[1] = SupportTeam.FeatureSet.WatermarkSos;
            }
            else
            {
                flags[0] = BusinessTeam.FeatureSet.Watermark;
                flags[1] = SupportTeam.FeatureSet.Watermark;
            }

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }
        public bool IsSupportViewOnly(TeamTypeCode tcode, bool isSrsSOS)
        {
            bool[] flags = new bool[2];

            if (isSrsSOS)
            {
                flags[0] = BusinessTeam.FeatureSet.ViewOnlySos;
                flags[1] = SupportTeam.FeatureSet.ViewOnlySos;
            }
            else
            {
                flags[0] = BusinessTeam.FeatureSet.ViewOnly;
                flags[1] = SupportTeam.FeatureSet.ViewOnly;
            }

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }

        public bool IsSupportViewOnlyAnnotation(TeamTypeCode tcode, bool isSrsSOS)
        {
            bool[] flags = new bool[2];

            if (isSrsSOS)
            {
                flags[0] = BusinessTeam.FeatureSet.AnnotationSos;
                flags[1] = SupportTeam.FeatureSet.AnnotationSos;
            }
            else
            {
                flags[0] = BusinessTeam.FeatureSet.Annotation;
                flags[1] = SupportTeam.FeatureSet.Annotation;
            }

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }
        
        /// <summary>
        /// SOS sessions never get file transfer, and the support team's flag is never read. A
        /// request for SOS therefore always returns false.
        /// </summary>
        public bool IsSupportFileTransfer(TeamTypeCode tcode, bool isSrsSOS)
        {
            // Track 'TRUE/FALSE' separately for biz and sos.
            bool[] flags = new bool[2];

            if (isSrsSOS)
            {
                flags[0] = false;
                flags[1] = false;
            }
            else
            {
                flags[0] = BusinessTeam.FeatureSet.FileTransfer;
                flags[1] = false;
            }

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }

        /// <summary>
        /// SOS sessions return false before either flag is read.
        /// </summary>
        public bool IsSupportOffSessionFileTransfer(TeamTypeCode tcode, bool isSrsSOS)
        {
            // Track 'TRUE/FALSE' separately for biz and sos.
            bool[] flags = new bool[2];

            if (isSrsSOS)
                return false;

            flags[0] = BusinessTeam.FeatureSet.OffSessionFile;
            flags[1] = SupportTeam.FeatureSet.OffSessionFile;

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }

        /// <summary>
        /// isSrsSOS is not read; the same Chat flags apply to both kinds of session.
        /// </summary>
        public bool IsSupportInSessionChat(TeamTypeCode tcode, bool isSrsSOS)
        {
            bool[] flags = new bool[2];

            flags[0] = BusinessTeam.FeatureSet.Chat;
            flags[1] = SupportTeam.FeatureSet.Chat;

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }

        /// <summary>
        /// SOS sessions return false before any team flag is read.
        /// </summary>
        public bool IsSupportOffSessionChat(TeamTypeCode tcode, bool isSrsSOS)
        {
            // Track 'TRUE/FALSE' separately for biz and sos.
            bool[] flags = new bool[2];

            if (isSrsSOS)
                return false;

            flags[0] = BusinessTeam.FeatureSet.OffSessionChat;
            flags[1] = SupportTeam.FeatureSet.OffSessionChat;

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }
        /// <summary>
        /// SOS sessions return false, as they do for SSH and the off-session features.
        /// </summary>
        public bool IsSupportCommandPrompt(TeamTypeCode tcode, bool isSrsSOS)
        {
            // Track 'TRUE/FALSE' separately for biz and sos.
            bool[] flags = new bool[2];

            if (isSrsSOS)
                return false;

            flags[0] = BusinessTeam.FeatureSet.CommandPrompt;
            flags[1] = SupportTeam.FeatureSet.CommandPrompt;

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }

        public bool IsSupportSSH(TeamTypeCode tcode, bool isSrsSOS)
        {
            // Track 'TRUE/FALSE' separately for biz and sos.
            bool[] flags = new bool[2];

            if (isSrsSOS)
                return false;

            flags[0] = BusinessTeam.FeatureSet.SSHComputer;
            flags[1] = SupportTeam.FeatureSet.SSHComputer;

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }

        /// <summary>
        /// The default is true, so a client without a permitted business team supports notes. The
        /// result is false only for a permitted business team whose type is one of the four listed.
        /// </summary>
        public bool IsSupportSessionNote()
        {
            bool ret = true;

            if (IsTeamPermitted(TeamTypeCode.STB))
            {
                if (BusinessTeam.TeamType == (int)SrsStbType.Base ||
                    BusinessTeam.TeamType == (int)SrsStbType.ManagedSecurity ||
                    BusinessTeam.TeamType == (int)SrsStbType.Sos ||
                    BusinessTeam.TeamType == (int)SrsStbType.SosEnterprise)
                {
                    ret = false;
                }
            }
            return ret;
        }

        /// <summary>
        /// This always asks for Max, so either team's flag enables voice calls.
        /// </summary>
        public bool IsSupportVoiceCall(bool isSrsSOS)
        {
            bool[] flags = new bool[2];

            if (isSrsSOS)
            {
                flags[0] = BusinessTeam.FeatureSet.VoiceCallSos;
                flags[1] = SupportTeam.FeatureSet.VoiceCallSos;
            }
            else
            {
                flags[0] = BusinessTeam.FeatureSet.VoiceCall;
                flags[1] = SupportTeam.FeatureSet.VoiceCall;
            }

            return IsSupportedByTeam(TeamTypeCode.Max, flags[0], flags[1]);
        }
    
        /// <summary>
        /// For SOS, the support team is chosen by EnableSeat alone, without the expiry test in
        /// IsTeamPermitted. Non-SOS sessions always use the business value. The cast does not check
        /// that the number names a defined AudioQualityOption.
        /// </summary>
        public AudioQualityOption GetAudioQuality(bool isSrsSOS)
        {
            if (isSrsSOS)
            {
                var isSosTeamActive = SupportTeam.EnableSeat;
                if (isSosTeamActive)
                {
                    return (AudioQualityOption)SupportTeam.FeatureSet.AudioQualitySos;
                }
                else
                {
                    return (AudioQualityOption)BusinessTeam.FeatureSet.AudioQualitySos;
                }
            }
            else
            {
                return (AudioQualityOption)BusinessTeam.FeatureSet.AudioQuality;
            }
        }

        /// <summary>
        /// When the SOS team is not permitted, the support slot takes the business ShareScreenSos
        /// flag. A request for SOS then returns the business team's flag.
        /// </summary>
        public bool IsSupportShareScreen(TeamTypeCode tcode, bool isSrsSOS)
        {
            // Track 'TRUE/FALSE' separately for biz and sos.
            bool[] flags = new bool[2];

            if (isSrsSOS)
            {
                flags[0] = BusinessTeam.FeatureSet.ShareScreenSos;

                if(IsTeamPermitted(TeamTypeCode.SOS))
                {
                    flags[1] = SupportTeam.FeatureSet.ShareScreenSos;
                }
                else
                {
                    flags[1] = BusinessTeam.FeatureSet.ShareScreenSos;
                }
            }
            else
            {
                flags[0] = BusinessTeam.FeatureSet.ShareScreen;
                flags[1] = SupportTeam.FeatureSet.ShareScreen;
            }

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }

        /// <summary>
        /// The key is opened under HKEY_CURRENT_USER at path. A team with a disabled seat is
        /// written as 0, and expiry is not considered.
        /// </summary>
        public void SaveTeamIDs2Registry(string path)
        {
            using (CRegistry key = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, path))
            {
                key.SetDWordValue("SPTSOSTeam", SupportTeam.EnableSeat ? SupportTeam.TeamId : 0);
                key.SetDWordValue("SPTSTATeam", ClassroomTeam.EnableSeat ? ClassroomTeam.TeamId : 0);
                key.SetDWordValue("SPTSTBTeam", BusinessTeam.EnableSeat ? BusinessTeam.TeamId : 0);
            }
        }

        /// <summary>
        /// isSrsSOS does not apply here; the same AccessSchedule flags are used for every request.
        /// </summary>
        public bool IsSupportAccessSchedule(TeamTypeCode tcode)
        {
            bool[] flags = new bool[2];
            flags[0] = BusinessTeam.FeatureSet.AccessSchedule;
            flags[1] = SupportTeam.FeatureSet.AccessSchedule;

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }

        /// <summary>
        /// The business team qualifies when its Privilege has the 2 or the 16 bit set. Example: 18
        /// gives true and 4 gives false. The support side is always false.
        /// </summary>
        public bool IsSupportGroupAssign(TeamTypeCode tcode)
        {
            bool[] flags = new bool[2];
            flags[0] = ((BusinessTeam.Privilege & 2L) != 0L || (BusinessTeam.Privilege & 16L) != 0L);
            flags[1] = false;

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }

        /// <summary>
        /// Only one team is consulted: support for SOS sessions and business otherwise. Example:
        /// with isSrsSOS false, Max returns the business OneToMany flag, and SOS returns false.
        /// </summary>
        public bool IsSupportOne2Many(TeamTypeCode tcode, bool isSrsSOS)
        {
            bool[] flags = new bool[2];

            if (isSrsSOS)
            {
                flags[0] = false; // Biz value always 'false'.
                flags[1] = SupportTeam.FeatureSet.OneToMany;
            }
            else
            {
                flags[0] = BusinessTeam.FeatureSet.OneToMany;
                flags[1] = false; // Support value always 'false'.
            }

            return IsSupportedByTeam(tcode, flags[0], flags[1]);
        }
    }
}
