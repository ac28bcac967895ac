/*
 * Keeps the client-side state for one remote session. That state is made of the base settings,
 * preferences per account and computer, the policy and team-feature data, and a few flags read
 * straight from the current-user registry. The constructor loads settings and preferences from the
 * registry. FillSessionConnectInfo then overwrites the login and server fields from a connect
 * request, parses the policy and features, reloads preferences under the session's key and applies
 * the attended or unattended defaults. Most other members combine TeamFeaturesInfo, PolicySrc,
 * Preference and BaseSetting.ClientFlagsObj to decide whether a feature is shown, enabled or
 * offered as a trial. OutputSessionEnvData copies these decisions into a SessionEnvData. The
 * remote-cursor members share one lock so that a cursor change and its tick are written together.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using solmetix.Flows;
using solmetix.Iris;
using Microsoft.Win32;
using solmetix.Cloud;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using solmetix.definitions;
using solmetix.Sessions;
using WinForms = System.Windows.Forms;
using solmetix.Sessions.Info;
using solmetix.JalbeLio;
using solmetix.Utilities;
using common.Utilities;
using solmetix.Log;

namespace solmetix.ViewModel
{
    /// <summary>
    /// ModuleName is the tag this class passes to CLogger for most of its log lines, while the
    /// H.265 probe and the QUIC checks log under their own literal tags.
    /// </summary>
    public class SessionDataModel : ILogSource
    {
        /// <summary>
        /// The RemoteCursor setter writes the cursor and CursorUpdateTick together under this lock,
        /// and the RemoteCursor getter and the SpareRemoteCursor setter take the same lock.
        /// </summary>
        private readonly object _lockCursor = new object();
        /// <summary>
        /// Each member before Max is an index into the array that GetTrialFeatures returns, and Max
        /// (9) is that array's length.
        /// </summary>
        public enum TrialFeatureType
        {
            VideoTMM,
            VideoUltraHighFPS,
            VideoTurbo240FPS,
            VideoBestQuality444,
            RemoteMic,
            RemoteUsb,
            AudioHigh,
            AudioUltraHigh384,
            RemoteStylus,
            Max,

            // The names the remote tab's menus use.
            Monitor = VideoTMM,
            /// <summary>
            /// The alias members are declared after Max and reuse existing values, so they add no
            /// slots, and IsFeatureTriable(FpsUltraHigh) reads the same entry as VideoUltraHighFPS.
            /// </summary>
            FpsUltraHigh = VideoUltraHighFPS,
            FpsTurbo = VideoTurbo240FPS,
            VideoProfileBestQualityWithYUV444 = VideoBestQuality444,
            DeviceRedirect = RemoteUsb,
            SuperAudio384Quality = AudioUltraHigh384,
        }
        /// <summary>
        /// The per-feature result of GetTrialFeatures. Unknown is the value every slot starts with
        /// and keeps when no team rule sets it; Supported means the feature is available now,
        /// ShowTrial means a trial should be offered, and Unsupported means neither.
        /// </summary>
        public enum TrialType
        {
            Unknown,
            Supported,
            ShowTrial,
            Unsupported,
        }

        /// <summary>
        /// _baseReg backs the registry flags EnableVideoCodecH265,
        /// IsEnableManualVideoPerformanceLog and IsEnableAutoVideoPerformanceLog, each of which
        /// reads or writes it on every access.
        /// </summary>
        private Utilities.CRegistry _baseReg;
        private Utilities.CRegistry _sessionReg;
        public uint ActiveDisplayId { get; set; } = 0xFFFFFFF0u;

        /// <summary>
        /// Starts at STATE_CLOSE and changes only through the SessionState setter.
        /// </summary>
        private SESSION_STATE _sessionState = SESSION_STATE.STATE_CLOSE;
        public Common.SessionPPConnectionType PPConnectionType { get; set; } = Common.SessionPPConnectionType.Unknown;

        /// <summary>
        /// BaseSetting.Init must run before SrsUUID and LoginInformation.Account are read, because
        /// Preference is keyed by that account and computer. A null uuid keeps whatever SrsUUID
        /// Init loaded.
        /// </summary>
        public SessionDataModel(string uuid = null)
        {
            // These two defaults are set before any settings load; nothing else in this class sets
            // IsKeyboardMap.
            ShowRecordingMenu = true;
            IsKeyboardMap = true;

            _baseReg = new Utilities.CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH);
            _sessionReg = new Utilities.CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH);
            BaseSetting = new ClientBaseSetting();
            BaseSetting.Init();
            // A session process's computer (-id): its connect request names it.
            BaseSetting.SrsUUID = uuid ?? BaseSetting.SrsUUID;
            // After the assignment above, uuid ?? BaseSetting.SrsUUID gives the same computer id
            // that BaseSetting now holds, so the preferences are read for the computer this
            // session targets.
            Preference = new SessionPreference(BaseSetting.LoginInformation.Account, uuid ?? BaseSetting.SrsUUID);
            Preference.LoadConfig();
            // This runs after LoadConfig, so Preference ends with BaseSetting's flags object
            // whatever the load put there.
            Preference.ClientFlagsObj = BaseSetting.ClientFlagsObj;
        }

        #region ILogSource 
        public string ModuleName => "SessionData";
        #endregion

        /// <summary>
        /// Tabs can be null; MonitorDisplay checks for that before it walks the tabs.
        /// </summary>
        public TabInfoCollection Tabs { get; set; }

        /// <summary>
        /// Shows a page (a UITemplate and what it is opened with) in place of the home tab of the
        /// UI key; the home process sets ShowPage.
        /// </summary>
        public Action<string, KeyValuePair<int, string>> ShowPage { get; set; }

        /// <summary>
        /// The home process's connection to the SOS server: whether it is up, and the SOS session
        /// and account it was made for.
        /// </summary>
        public bool IsSosConnected { get; set; } = false;
        public string SosSessionId { get; set; } = string.Empty;
        public string AccountId { get; set; } = string.Empty;

        /// <summary>
        /// What the session's remote tab is made with: the computer's name is its title.
        /// </summary>
        public TabRemoteInitParam TabRemoteInitInfo => new TabRemoteInitParam { WindowTitle = BaseSetting.ServerName, ConnectionType = BaseSetting.ConnMode };

        /// <summary>
        /// The request is logged even when no ShowPage handler is set; in that case the invoke does
        /// nothing.
        /// </summary>
        public void ShowSos(string uiKey, KeyValuePair<int, string> page)
        {
            CLogger.LOG_INFO(ModuleName, "show page {0} for tab {1}", page.Key, uiKey);
            ShowPage?.Invoke(uiKey, page);
        }

        /// <summary>
        /// Get-only and set once in the constructor; FillSessionConnectInfo and ImportSrsInfo
        /// change its fields rather than replacing it.
        /// </summary>
        public ClientBaseSetting BaseSetting { get; }

        public SessionPreference Preference { get; private set; }
        /// <summary>
        /// Null until UpdatePolicySrcInfo runs, and null again after ClearFeaturesAndPolicy.
        /// Members that use ?. tolerate that, but IsEnableQuic (once QUIC is supported) and
        /// OutputSessionEnvData read fields of PolicySrc directly.
        /// </summary>
        public  PolicySrcInfo PolicySrc { get; private set; }
        /// <summary>
        /// Replaced only by valid feature data and reset to null by ClearFeaturesAndPolicy.
        /// CorrespondingTeam, GetTeamTrialStatus, IsShowSessionNotePromotion, GetAudioQualityOption
        /// and SaveAccountInfo4NextAutoLogin need it to be non-null.
        /// </summary>
        public  ClientDataFeatures TeamFeaturesInfo { get; private set; }
        private SrsSetting _srsSetting = null;

        /// <summary>
        /// The setter reads value.EncoderProfile at once, so the assigned value must not be null. A
        /// null EncoderProfile sets the flags' PerformanceProfile to 0.
        /// </summary>
        public SrsSetting SRSSetting
        {
            get => _srsSetting;
            set
            {
                _srsSetting = value;
                BaseSetting.ClientFlagsObj.PerformanceProfile = _srsSetting.EncoderProfile ?? 0;
            }
        }

        public MultiMonitorInfo MultiMonitorInformation { get; set; }
        public TerminalSessionList TerminalSessionInfo { get; set; }
        public bool ShowRecordingMenu { get; set; }
        public bool IsKeyboardMap { get; set; }
        /// <summary>
        /// The stylus is shown only when all three tests pass: the server is not SOS, the local OS
        /// major version is at least 10, and the flags report pen support as exactly 1.
        /// </summary>
        public bool ShowRemoteStylus
        {
            get
            {
                if (BaseSetting.SrsType == (int)SERVER_TYPE.SERVER_SOS)
                {
                    return false;
                }
                if (Environment.OSVersion.Version.Major < 10)
                {
                    return false;
                }

                if (BaseSetting.ClientFlagsObj.IsSupportPenMode != 1)
                {
                    return false;
                }

                return true;
            }
        }

        /// <summary>
        /// For an RDP device the result depends only on one capability bit and returns before the
        /// SOS test, so SOS does not hide it there. Any other device shows the mic only when it is
        /// Windows or Mac and the server is not SOS.
        /// </summary>
        public bool ShowRemoteMic
        {
            get
            {
                if (BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_WINDOWS_RDP)
                {
                    return BaseSetting.ClientFlagsObj.SrsCapabilityObj.IsFlagOn(66u);
                }

                if (BaseSetting.SrsDevType != DEV_TYPE.DEV_TYPE_WINDOWS &&
                   BaseSetting.SrsDevType != DEV_TYPE.DEV_TYPE_MAC)
                {
                    return false;
                }

                if (BaseSetting.SrsType == (int)SERVER_TYPE.SERVER_SOS)
                {
                    return false;
                }

                return true;
            }
        }

        /// <summary>
        /// False while no feature data is loaded; otherwise the team features decide.
        /// </summary>
        public bool ShowSessionNote
        {
            get
            {
                if (TeamFeaturesInfo == null)
                {
                    return false;
                }

                return TeamFeaturesInfo.IsSupportSessionNote();
            }
        }

        public RegionInfo RegionInformation { get; set; }

        /// <summary>
        /// Holds Environment.TickCount in milliseconds, which wraps to negative after about 24.9
        /// days of uptime, so readers should compare ticks by difference.
        /// </summary>
        public int CursorUpdateTick { get; set; } = 0;
        private WinForms.Cursor _remoteCursor;
        /// <summary>
        /// The setter compares with the current cursor outside the lock and writes only on a
        /// change, so setting the same cursor again leaves CursorUpdateTick unchanged.
        /// </summary>
        public WinForms.Cursor RemoteCursor
        {
            get
            {
                lock (_lockCursor)
                {
                    return _remoteCursor;
                }
            }
            set
            {
                if (_remoteCursor != value)
                {
                    lock (_lockCursor)
                    {
                        _remoteCursor = value;
                        CursorUpdateTick = Environment.TickCount;
                    }
                }
            }
        }


        private WinForms.Cursor _spareRemoteCursor;
        /// <summary>
        /// The fallback that RestoreCursor applies. Its setter takes the shared lock, but the
        /// getter reads the field without it.
        /// </summary>
        public WinForms.Cursor SpareRemoteCursor
        {
            get
            {
                return _spareRemoteCursor;
            }
            set
            {
                lock (_lockCursor)
                {
                    _spareRemoteCursor = value;
                }
            }
        }

        /// <summary>
        /// Returns true only when a spare cursor existed and was applied. Otherwise it falls back
        /// to the arrow and returns false. Because the RemoteCursor setter skips equal values,
        /// restoring the arrow when it is already current does not move the tick.
        /// </summary>
        public bool RestoreCursor()
        {
            if (SpareRemoteCursor == null)
            {
                RemoteCursor = WinForms.Cursors.Arrow;
            }
            else
            {
                RemoteCursor = SpareRemoteCursor;
                return true;
            }
            return false;
        }

        private int _monitorDisplay;
        /// <summary>
        /// Runs only when the value changes. For each remote tab it finds the menu item whose model
        /// name is "RSSwitchMonitors" followed by the new value (2 gives "RSSwitchMonitors2") and
        /// checks it. Tabs without that item are left as they are.
        /// </summary>
        public int MonitorDisplay
        {
            get
            {
                return _monitorDisplay;
            }
            set
            {
                if (_monitorDisplay != value)
                {
                    _monitorDisplay = value;

                    if (Tabs != null)
                    {
                        Tabs.IterateTabAndDo<TabRemote>(tr =>
                        {
                            var menuItem = ToolMenuItem.FindWithModelName(tr.ToolMenu, "RSSwitchMonitors" + value.ToString());
                            if (menuItem != null)
                            {
                                menuItem.IsChecked = true;
                            }
                        });
                    }
                }
            }
        }
        /// <summary>
        /// The out list is always set, and it is empty when the method returns false because
        /// multi-video-stream is off or no monitor info exists. Otherwise MultiMonitorInformation
        /// fills it and gives the result.
        /// </summary>
        public bool GetTMMModeList(out List<uint> monitorList)
        {
            monitorList = new List<uint>();
            if (!BaseSetting.ClientFlagsObj.MultiVideoStream || MultiMonitorInformation == null)
            {
                return false;
            }

            return MultiMonitorInformation.GetTMMModeList(out monitorList);
        }

        private bool _refreshSrsList = false;

        public SESSION_STATE SessionState
        {
            get => _sessionState;
            set
            {
                if (_sessionState != value)
                {
                    _sessionState = value;
                }
            }
        }

        public bool RefreshSrsList
        {
            get
            {
                return _refreshSrsList;
            }
            set
            {
                _refreshSrsList = value;
            }
        }

        public uint CurrentDisplayUIId { get; set; } = 0;

        /// <summary>
        /// The client flags are saved first, then each preference group. MonitorMode is copied from
        /// the active monitor id before SaveMonitorMode, so that save writes the current monitor,
        /// or 0 when there is no multi-monitor info.
        /// </summary>
        public void SaveSettings(SessionTypeDefs sessionType = SessionTypeDefs.Remote)
        {
            BaseSetting.ClientFlagsObj.Save();

            Preference.SaveRelayFPS();
            Preference.SaveLanFPS();
            Preference.SaveRemoteStylus();
            Preference.SaveKeyboardMapping();
            Preference.SaveDimensions(sessionType);
            Preference.MonitorMode = MultiMonitorInformation?.ActiveID ?? 0;
            Preference.SaveMonitorMode();
            Preference.SaveClipboardSync();
            Preference.SaveAudioQuality();
            Preference.SaveKbShortcuts();
        }

        /// <summary>
        /// An SOS server maps to the support team and every other server type to the business team.
        /// TeamFeaturesInfo must be loaded, since it is read without a null check.
        /// </summary>
        public TeamInfo CorrespondingTeam
        {
            get
            {
                switch ((SERVER_TYPE)BaseSetting.SrsType)
                {
                    case SERVER_TYPE.SERVER_SOS:
                        return TeamFeaturesInfo.SupportTeam;
                }
                return TeamFeaturesInfo.BusinessTeam;
            }
        }

        /// <summary>
        /// SOS sessions take the attended defaults and all others the unattended ones. Only BothOff
        /// and BothOn change the two clipboard directions; any other direction keeps the values
        /// LoadConfig read. View-only is set to the inverse of the full-control default, so a
        /// default of full control turns view-only off.
        /// </summary>
        private void SetDefaultValue()
        {
            if (BaseSetting.IsSos)
            {
                switch (Preference.DefaultClipboardSyncAttended)
                {
                    case Common.PPClipboardSyncDirection.BothOff:
                        Preference.ClipboardSyncUpstream = false;
                        Preference.ClipboardSyncDownstream = false;
                        break;
                    case Common.PPClipboardSyncDirection.BothOn:
                        Preference.ClipboardSyncUpstream = true;
                        Preference.ClipboardSyncDownstream = true;
                        break;
                }
                BaseSetting.ClientFlagsObj.EnableViewOnly = !Preference.DefaultFullControlAttended;
            }
            else
            {
                switch (Preference.DefaultClipboardSyncUnattended)
                {
                    case Common.PPClipboardSyncDirection.BothOff:
                        Preference.ClipboardSyncUpstream = false;
                        Preference.ClipboardSyncDownstream = false;
                        break;
                    case Common.PPClipboardSyncDirection.BothOn:
                        Preference.ClipboardSyncUpstream = true;
                        Preference.ClipboardSyncDownstream = true;
                        break;
                }
                BaseSetting.ClientFlagsObj.EnableViewOnly = !Preference.DefaultFullControlUnattended;
            }
        }

        /// <summary>
        /// Compares the exempted source UUID from the preference with this app's UUID, ignoring
        /// case.
        /// </summary>
        public bool IsSessionRecordingPolicyExemption()
        {
            return Preference.SessionRecordingInformation.SrcUUIDExemption.Equals(BaseSetting.AppInformation.UUID, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Recording is forced when the policy has a recording rule for the current SOS or non-SOS
        /// mode and this device is not the exempted one. A missing PolicySrc or SecurityControl
        /// gives false.
        /// </summary>
        public bool IsForceSessionRecordingByPolicy()
        {
            return (PolicySrc?.SecurityControl?.GetSessionRecordingPolicy(BaseSetting.IsSos) != null && !IsSessionRecordingPolicyExemption());
        }

        /// <summary>
        /// Unlike the overload above, this one takes the SOS mode from the caller and does not
        /// consider the device exemption.
        /// </summary>
        public bool IsForceSessionRecordingByPolicy(bool isSos)
        {
            return (PolicySrc?.SecurityControl?.GetSessionRecordingPolicy(isSos) != null);
        }

        public PolicySessionRecording GetForceSessionRecordingByPolicyInfo(bool isSos)
        {
            return PolicySrc?.SecurityControl?.GetSessionRecordingPolicy(isSos);
        }

        /// <summary>
        /// Reads and writes the registry value directly, separate from
        /// ClientFlagsObj.EnableVideoCodecH265, which the H.265 checks and OutputSessionEnvData
        /// use. A missing or null value reads as false, and a present value is unboxed as bool, so
        /// it must have been stored as one.
        /// </summary>
        public bool EnableVideoCodecH265
        {
            get
            {
                object outVal = null;
                return _baseReg.GetValue("EnableVideoCodecH265", out outVal) ? ((outVal != null) && (bool)outVal) : false;
            }
            set
            {
                _baseReg.SetVaue("EnableVideoCodecH265", value);
            }
        }

        /// <summary>
        /// Same pattern as EnableVideoCodecH265: an absent or null registry value means false.
        /// </summary>
        public bool IsEnableManualVideoPerformanceLog
        {
            get
            {
                object outVal = null;
                return _baseReg.GetValue("EnableVideoPerformanceLog", out outVal) ? ((outVal != null) && (bool)outVal) : false;
            }
            set
            {
                _baseReg.SetVaue("EnableVideoPerformanceLog", value);
            }
        }

        /// <summary>
        /// The registry stores the inverse under a "Disable" name, so a missing value means
        /// enabled, and setting true writes false.
        /// </summary>
        public bool IsEnableAutoVideoPerformanceLog
        {
            get
            {
                object outVal = null;
                return _baseReg.GetValue("DisableAutoVideoPerformanceLog", out outVal) ? !((outVal != null) && (bool)outVal) : true;
            }
            set
            {
                _baseReg.SetVaue("DisableAutoVideoPerformanceLog", !value);
            }
        }

        /// <summary>
        /// The SOS flag comes from the server type, and the result is 0 when no feature data is
        /// loaded.
        /// </summary>
        public uint GetVideoProfile(Common.TeamTypeCode tcode)
        {
            bool isSos = BaseSetting.SrsType == (int)SERVER_TYPE.SERVER_SOS;
            return TeamFeaturesInfo?.GetVideoProfile(tcode, isSos) ?? 0;
        }

        /// <summary>
        /// Needs one video-profile bit and the YUV444 client flag. With checkH265 false that is
        /// enough. Otherwise H.265 must also be enabled and the hardware must pass the 4:4:4 probe.
        /// </summary>
        public bool IsSupportPPYUV444(bool checkH265 = true)
        {
            bool bSupport = false;
            bool bH265_444 = (GetVideoProfile(Common.TeamTypeCode.Max) & 2u) == 2u &&
                                            BaseSetting.ClientFlagsObj.YUV444;
            if (bH265_444)
            {
                if (!checkH265)
                {
                    bSupport = true;
                    return bSupport;
                }

                if (BaseSetting.ClientFlagsObj.EnableVideoCodecH265)
                {
                    // A value of -1 means not yet probed. The probe stores 1 or 0 in the flags, so
                    // later calls skip it. For example, -1 leads to a probe, the probe stores 1,
                    // the call returns true, and the next call reads 1 without probing.
                    if (BaseSetting.ClientFlagsObj.SupportHwH265Yuv444 == -1)
                    {
                        // The player is created only for this probe, with a logging callback and
                        // empty frame and error callbacks, and is disposed straight after.
                        AlbeNix.Player player = new AlbeNix.Player(true, (msg) => CLogger.LOG_INFO("SessionDataModel", "detect h265-444, " + msg), (obj, format, monitorIdx, data, pitch, width, height) => { }, (obj, err) => { });

                        uint outSupportBits = 0;
                        BaseSetting.ClientFlagsObj.SupportHwH265Yuv444 = player.IsYUV444Supported(AlbeNix.VIDEO_CODEC_TYPE.H265, 65534u, out outSupportBits) ? 1 : 0;
                        player.Dispose();
                        CLogger.LOG_INFO("SessionDataModel", "HW H265-444 support({0})", BaseSetting.ClientFlagsObj.SupportHwH265Yuv444 == 1 ? "*" : "");
                    }
                    if (BaseSetting.ClientFlagsObj.SupportHwH265Yuv444 == 1)
                    {
                        bSupport = true;
                    }
                }
            }

            return bSupport;
        }

        /// <summary>
        /// Returns false unless the team features report QUIC support for this mode; a null
        /// TeamFeaturesInfo also gives false. Past that check PolicySrc is read without a null
        /// test, so policy data must be loaded.
        /// </summary>
        public bool IsEnableQuic(string srsUuid = "", bool isSos = false)
        {
            bool isQuicEnabled = false;
            if (true != TeamFeaturesInfo?.IsSupportQUIC(Common.TeamTypeCode.Max, isSos))
            {
                return false;
            }
            object outVal;
            // SOS uses a single preference: a negative value defers to the policy, and zero or
            // positive decides directly, with 0 meaning off.
            if (isSos)
            {
                CLogger.LOG_INFO("QUIC-SOS", "regkey g:{0}, policy:{1}", Preference.EnableSosQuic, PolicySrc.FeatureControl.QuicSos ? 1 : 0);
                if (Preference.EnableSosQuic < 0)
                {
                    isQuicEnabled = PolicySrc.FeatureControl.QuicSos;
                }
                else
                {
                    isQuicEnabled = Preference.EnableSosQuic > 0;
                }

            }
            else
            {
                CLogger.LOG_INFO("QUIC", "regkey a:{0}, g:{1}, policy:{2}", Preference.EnableQuicAccount, Preference.EnableQuic, PolicySrc.FeatureControl.Quic ? 1 : 0);

                // Without SOS, a per-account value for the computer wins when it is 0 or more,
                // then the global preference, then the policy. For example, account 0 with global
                // 1 gives false, while account -1 with global 1 gives true.
                int enableAcc = -1;
                if (!string.IsNullOrEmpty(srsUuid))
                {
                    // With a computer id, the per-account option is read fresh and also stored in
                    // Preference.EnableQuicAccount, so a later call without an id reuses it. A
                    // negative GetOption result counts as unset (-1).
                    enableAcc = Preference.GetOption(SessionPreference.PreferenceOptionId.EnableQuicAccount, BaseSetting.LoginInformation.Account, srsUuid, out outVal) >= 0 ? (int)outVal : -1;
                    Preference.EnableQuicAccount = enableAcc;
                    CLogger.LOG_INFO("QUIC", "regkey a:{0}", enableAcc);
                }
                else
                {
                    enableAcc = Preference.EnableQuicAccount;
                }

                if(enableAcc >= 0)
                {
                    isQuicEnabled = enableAcc > 0;
                }
                else if (Preference.EnableQuic >= 0)
                {
                    isQuicEnabled = Preference.EnableQuic > 0;
                }
                else
                {
                    isQuicEnabled = PolicySrc.FeatureControl.Quic;
                }
            }
            return isQuicEnabled;
        }
        /// <summary>
        /// Both the client's support flag and the account's keyboard-mapping preference must be on.
        /// </summary>
        public bool IsKeyboardInput2EnabledByAccount()
        {
            return BaseSetting.ClientFlagsObj.IsSupportKeyboardInput2() && Preference.KeyboardMapping2;
        }
        /// <summary>
        /// Returns Unsupported, not host and not high fee unless every gate passes: a non-SOS
        /// session, a business team of one of the listed types, a seat enabled, not expired, and
        /// not a Trial or Resold kind.
        /// </summary>
        public (Common.TrialStatusType trialStatus, bool isHost, bool forHighFee) GetTeamTrialStatus()
        {
            if (BaseSetting.IsSos)
            {
                //Currently all features for SOS does not having trail , always return Unsupported for SOS;
                return (Common.TrialStatusType.Unsupported, false, false);
            }
            var trialStatus = Common.TrialStatusType.Unsupported;
            bool isHost = false;
            bool forHighFee = false;
            var team = TeamFeaturesInfo.BusinessTeam;

            if ((team.TeamType == (int)Common.SrsStbType.SbaSolo) ||
                (team.TeamType == (int)Common.SrsStbType.SbaPro) ||
                (team.TeamType == (int)Common.SrsStbType.UnifyAccessSolo) ||
                (team.TeamType == (int)Common.SrsStbType.UnifyAccessPro) ||
                (team.TeamType == (int)Common.SrsStbType.StbAccessWithoutLimit) ||
                (team.TeamType == (int)Common.SrsStbType.StbAccessWithLimit) ||
                (team.TeamType == (int)Common.SrsStbType.StbRemoteSupport) ||
                (team.TeamType == (int)Common.SrsStbType.UnifyAccess) ||
                (team.TeamType == (int)Common.SrsStbType.RemoteSupportTopping))
            {
                if (team.EnableSeat && team.Expiration != Common.TeamFeatureExpiration.Expired &&
                    team.Kind != Common.TeamFeatureKind.Trial &&
                    team.Kind != Common.TeamFeatureKind.Resold)
                {
                    // isHost is true only for the team owner and is set only after the eligibility
                    // gates above pass.
                    isHost = (team.Role == Common.TeamUserRole.Owner);
                    // The three Stb types use the premium trial counter and mark forHighFee; the
                    // other listed types use the SbaPro counter. A time left of 0 means Triable, a
                    // negative value Expired and a positive value InTrial. For example, an SbaSolo
                    // team with 5 left is InTrial.
                    if ((team.TeamType == (int)Common.SrsStbType.StbAccessWithoutLimit) ||
                        (team.TeamType == (int)Common.SrsStbType.StbAccessWithLimit) ||
                        (team.TeamType == (int)Common.SrsStbType.StbRemoteSupport))
                    {
                        forHighFee = true;
                        trialStatus = (team.SrsPremiumTrialTimeLeft == 0) ? Common.TrialStatusType.Triable :

                            (team.SrsPremiumTrialTimeLeft < 0) ? Common.TrialStatusType.Expired : Common.TrialStatusType.InTrial;
                    }
                    else
                    {
                        trialStatus = (team.SbaProTrialTimeLeft == 0) ? Common.TrialStatusType.Triable :
                            (team.SbaProTrialTimeLeft < 0) ? Common.TrialStatusType.Expired : Common.TrialStatusType.InTrial;
                    }
                }
            }
            return (trialStatus, isHost, forHighFee);
        }

        /// <summary>
        /// The local path returns Unavailable when there is no server setting. Otherwise one
        /// in-session flag bit chooses between the server's annotation value and the client's
        /// stored status. The remote path reads SRSSetting without a check and treats a null
        /// annotation as 0.
        /// </summary>
        public ViewOnlyAnnoStatus GetAnnotationStatus(bool local = true)
        {
            int status;
            if (local)
            {
                if (SRSSetting == null)
                {
                    return ViewOnlyAnnoStatus.Unavailable;
                }

                status = (int)(BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn(4u) ?
                   (ViewOnlyAnnoStatus)SRSSetting.Annotation : BaseSetting.ClientFlagsObj.ViewOnlyAnnotationStatus);
            }
            else
            {
                status = SRSSetting.Annotation ?? 0;
            }
            // Any number that is not a defined ViewOnlyAnnoStatus member, from either source,
            // becomes Unavailable.
            if (!Enum.IsDefined(typeof(ViewOnlyAnnoStatus), status))
            {
                return ViewOnlyAnnoStatus.Unavailable;
            }
            return (ViewOnlyAnnoStatus)status;
        }

        /// <summary>
        /// View-only counts as on when the client flag is set or the local annotation status has a
        /// numeric value above 0.
        /// </summary>
        public bool IsViewOnlyModeOn()
        {
            return (BaseSetting.ClientFlagsObj.EnableViewOnly || (int)GetAnnotationStatus(true) > 0);
        }

        /// <summary>
        /// For SOS the team must be permitted for SOS: a free support team shows the promotion only
        /// when NonCommercial, and a basic team always does. Otherwise an STB-permitted business
        /// team shows it only when it is SbaSolo or UnifyAccessSolo.
        /// </summary>
        public bool IsShowSessionNotePromotion()
        {
            bool bShowPromotion = false;
            if (BaseSetting.IsSos)
            {
                if (TeamFeaturesInfo.IsTeamPermitted(Common.TeamTypeCode.SOS))
                {
                    switch (TeamFeaturesInfo.SupportTeam.TeamType)
                    {
                        case (int)Common.SrsStbType.RemoteSupportFree:
                            bShowPromotion = TeamFeaturesInfo.SupportTeam.NonCommercial;
                            break;
                        case (int)Common.SrsStbType.RemoteSupportBasic:
                            bShowPromotion = true;
                            break;
                    }
                }
            }
            else if (TeamFeaturesInfo.IsTeamPermitted(Common.TeamTypeCode.STB))
            {
                if (TeamFeaturesInfo.BusinessTeam.TeamType == (int)Common.SrsStbType.SbaSolo ||
                    TeamFeaturesInfo.BusinessTeam.TeamType == (int)Common.SrsStbType.UnifyAccessSolo)
                {
                    bShowPromotion = true;
                }
            }
            return bShowPromotion;
        }

        /// <summary>
        /// The three IsRDPMode conditions, plus the resolution choice set to using all monitors.
        /// </summary>
        public bool IsRDPPassthroughMode
        {
            get
            {
                return Preference.EnableRDPPassthrough &&
                       BaseSetting.ClientFlagsObj.SupportRDPPassthrough &&
                       BaseSetting.IsRDPPassThroughType &&
                       (int)Preference.SrsResolutionIndex == (int)Common.EnumResolutions.RES_RDP_USE_ALL_MONITORS;
            }
        }
        /// <summary>
        /// Requires the preference, the client's support flag and an RDP pass-through server type
        /// all at once.
        /// </summary>
        public bool IsRDPMode
        {
            get
            {
                return Preference.EnableRDPPassthrough &&
                       BaseSetting.ClientFlagsObj.SupportRDPPassthrough &&
                       BaseSetting.IsRDPPassThroughType;
            }
        }
        /// <summary>
        /// is AR OSC
        /// </summary>
        public bool IsARSOS
        {
            // True for the iOS or Android AR device types, whatever the server type.
            get
            {
                return BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_IOS_AR ||
                       BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_ANDROID_AR;
            }
        }
        /// <summary>
        /// Clipboard2 is used only when the preference does not disable it and the client flags
        /// report support.
        /// </summary>
        public bool IsSupportClipboard2()
        {
            return (!Preference.DisableClipboard2 && BaseSetting.ClientFlagsObj.SupportClipboard2);
        }

        /// <summary>
        /// Both a cloud capability bit of the login and a bit of the aggregate permission flags
        /// must be set.
        /// </summary>
        public bool IsEnableCloudRecording
        {
            get
            {
                return BaseSetting.LoginInformation.CloudCapabilityObj.IsFlagOn(52u) &&
                       BaseSetting.ClientFlagsObj.AggregatePermissionObj.IsFlagOn(21u);
            }
        }

        /// <summary>
        /// Support can come from the team features or from the policy's relay feature, but the
        /// EnablePremiumRelay preference must also be on. A null TeamFeaturesInfo or PolicySrc
        /// counts as no support from that source.
        /// </summary>
        public bool IsSupportPremiumRelay()
        {
            return ((TeamFeaturesInfo?.IsSupportPremiumRelay(Common.TeamTypeCode.Max, BaseSetting.IsSos) ?? false) ||
                    (PolicySrc?.WaterfallControl.PerformanceRelay.Feature ?? false)) && Preference.EnablePremiumRelay;
        }


        /// <summary>
        /// For SOS it prefers the support team's id and falls back to the business team's when that
        /// is 0; for RMM it uses the RMM team. For other types it takes the business team if it has
        /// a seat, else the support team if it has one. It is 0 when nothing applies.
        /// </summary>
        public int TeamId
        {
            get
            {
                var team = 0;
                switch ((SERVER_TYPE)BaseSetting.SrsType)
                {
                    case SERVER_TYPE.SERVER_SOS:
                        team = TeamFeaturesInfo?.SupportTeam?.TeamId ?? 0;
                        if (team == 0)
                        {
                            team = TeamFeaturesInfo?.BusinessTeam?.TeamId ?? 0;
                        }
                        break;
                    case SERVER_TYPE.SERVER_RMM:
                        team = TeamFeaturesInfo?.RMMTeam?.TeamId ?? 0;
                        break;
                    default:
                        if (TeamFeaturesInfo?.BusinessTeam?.EnableSeat ?? false)
                        {
                            team = TeamFeaturesInfo.BusinessTeam.TeamId;
                        }
                        else if (TeamFeaturesInfo?.SupportTeam?.EnableSeat ?? false)
                        {
                            team = TeamFeaturesInfo.SupportTeam.TeamId;
                        }
                        break;
                }

                return team;
            }
        }

        /// <summary>
        /// Chooses a team the same way TeamId does. For SOS the ?? -1 fallback is compared with
        /// Unknown, and any known type is shifted by 100, so a support team of type 3 gives 103.
        /// Unlike GetTeamType, it adds this offset and checks seats in the default case.
        /// </summary>
        public Common.SrsStbType TeamType
        {
            get
            {
                var type = Common.SrsStbType.Unknown;
                switch ((SERVER_TYPE)BaseSetting.SrsType)
                {
                    case SERVER_TYPE.SERVER_SOS:
                        type = (Common.SrsStbType)(TeamFeaturesInfo?.SupportTeam?.TeamType ?? -1);
                        if (type == Common.SrsStbType.Unknown)
                        {
                            type = (Common.SrsStbType)(TeamFeaturesInfo?.BusinessTeam?.TeamType ?? -1);
                        }
                        if (type != Common.SrsStbType.Unknown)
                        {
                            type += 100;
                        }
                        break;
                    case SERVER_TYPE.SERVER_RMM:
                        type = (Common.SrsStbType)(TeamFeaturesInfo?.RMMTeam?.TeamType ?? -1);
                        break;
                    default:
                        if (TeamFeaturesInfo?.BusinessTeam?.EnableSeat ?? false)
                        {
                            type = (Common.SrsStbType)TeamFeaturesInfo.BusinessTeam.TeamType;
                        }
                        else if (TeamFeaturesInfo?.SupportTeam?.EnableSeat ?? false)
                        {
                            type = (Common.SrsStbType)TeamFeaturesInfo.SupportTeam.TeamType;
                        }
                        break;
                }
                return type;
            }
        }

        /// <summary>
        /// Packs the session's settings into a new SessionEnvData. The preference's resolution
        /// option is read first and then overwritten with the fixed table's size for
        /// SrsResolutionIndex. PolicySrc.NetworkControl is read without a null check.
        /// </summary>
        public void OutputSessionEnvData(out SessionEnvData envData)
        {
            Common.ResolutionInfo resolOption = Preference.GetResolution();
            envData = new SessionEnvData
            {
                SrsType = BaseSetting.SrsType,
                IsLocalSrs = BaseSetting.LocalSrsUUID == BaseSetting.SrsUUID,
                SOSConnectType = SOSConnectType,
                SessionCategory = BaseSetting.SessionCategory,
                ApiServerUrl = BaseSetting.LoginInformation.Host,
                Region = BaseSetting.LoginInformation.Region,
                AppVersion = BaseSetting.AppInformation.Version,
                UserAgent = BaseSetting.AppInformation.UserAgent,
                DeviceUUID = BaseSetting.AppInformation.UUID,
                DeviceName = BaseSetting.SystemInformation.ComputerName,
                CapabilityHex = BaseSetting.LoginInformation.CloudCapabilityHex,
                HostTrackingCas = BaseSetting.LoginInformation.HostTrackingCas,
                Account = BaseSetting.LoginInformation.Account,
                Password = BaseSetting.LoginInformation.Password,
                AccessToken = BaseSetting.LoginInformation.AccessToken,
                AutoReconnectTimeout = BaseSetting.ClientFlagsObj.AutoReconnect,
                ClientDeviceName = BaseSetting.SystemInformation.ComputerName,
                TeamDisplayName = BaseSetting.TeamDispName,
                MonitorLayout = BaseSetting.MonitorLayout,
            };
            envData._Credential.TwoFAVerified = BaseSetting.LoginInformation.TwoFAVerified;

            envData._ConnectInfo.EnableFIPS = BaseSetting.ClientFlagsObj.EnableFIPS;
            envData._ConnectInfo.EnableTls13 = BaseSetting.ClientFlagsObj.EnableTls13;
            envData._ConnectInfo.EnableWebSocket = Preference.EnableWebSocket;
            // Relay bridging is on if either the client flag or the preference asks for it; the
            // same rule applies to IPv6 with the policy.
            envData._ConnectInfo.CloudRelayBridge = (BaseSetting.ClientFlagsObj.CloudRelayBridge || Preference.RelayBridge);
            envData._ConnectInfo.EnableSSLSNI = Preference.EnableSSLSNI;
            envData._ConnectInfo.EnableIPV6 = Preference.EnableIPV6 || PolicySrc.NetworkControl.EnableIPV6;

            envData._Settings.ResolutionOption = Preference.SrsResolutionIndex;
            resolOption.Width = Common.FixedResolutionInfoTable.Table[(int)Preference.SrsResolutionIndex].Width;
            resolOption.Height = Common.FixedResolutionInfoTable.Table[(int)Preference.SrsResolutionIndex].Height;
            // Best-fit keeps the table size unless the target is an RDP device with pass-through
            // on; then it uses the size of the monitor holding the main window. All-monitors uses
            // the union of the stored monitor layout. Dynamic keeps the table values.
            switch (Preference.SrsResolutionIndex)
            {
                case Common.EnumResolutions.RES_BESTFIT:
                    if(BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_WINDOWS_RDP &&
                        Preference.EnableRDPPassthrough)
                    {
                        IntPtr hWnd = IntPtr.Zero;
                        // The main window's handle is read through the WPF dispatcher. Invoke is
                        // synchronous, so hWnd is set before the next line, and a call from the UI
                        // thread itself runs inline.
                        Application.Current.Dispatcher.Invoke(() =>
                        {
                            hWnd = new System.Windows.Interop.WindowInteropHelper(Application.Current.MainWindow).Handle;
                        });
                        Rectangle rect = Screens.GetMonitorRectFromWindow(hWnd);
                        resolOption.Width = rect.Width; resolOption.Height = rect.Height;
                    }
                    break;
                case Common.EnumResolutions.RES_RDP_USE_ALL_MONITORS:
                    {
                        var rects = DisplayDataList.ToRectangleList(this.BaseSetting.MonitorLayout, 0, 0);
                        // Only the second out value, the union's size, is used; the first is
                        // discarded.
                        Screens.GetUnionRectangle(false, rects, out var _, out var dealWidthall);
                        resolOption.Width = dealWidthall.Width; resolOption.Height = dealWidthall.Height;
                    }
                    break;
                case Common.EnumResolutions.RES_RDP_DYNAMIC:
                    break;
            }

            envData._Settings._Resolution = new solmetix.Sessions.Resolution((UInt32)resolOption.Width, (UInt32)resolOption.Height);

            envData._Settings.Fps = Preference.RelayFPS;
            envData._Settings.LanFps = Preference.LanFPS;

            // A negative per-account value defers to the global ShowRemoteCursor. Otherwise any
            // positive value means show, so 0 hides the cursor even if the global setting is on.
            envData._Settings.ShowRemoteCursor = Preference.ShowRemoteCursorAccount < 0 ? Preference.ShowRemoteCursor : Preference.ShowRemoteCursorAccount > 0;
            envData._Settings.KeyboardInput2 = BaseSetting.ClientFlagsObj.EnableKeyboardInput2;
            envData._Settings.RemoteUsb = BaseSetting.ClientFlagsObj.EnableRemoteUSB;
            envData._Settings.EnableAudioQuality = BaseSetting.ClientFlagsObj.SupportAudioQuality;
            envData._Settings.AudioQualityOption = (int)Preference.AudioQualitySettings.qualityOption;
            envData._Settings.AudioMute = Preference.AudioQualitySettings.isMute;
            // The client flags first pick the legacy-mode defaults for the current background
            // mode, then per-preference values of 0 or more override them. For example,
            // EnableLegacyMode 0 forces false whatever the flag said.
            if (Preference.IsV3InBackgroundMode)
            {
                envData._Settings.PerformanceOptLegacyMode = BaseSetting.ClientFlagsObj.PerformanceOptionAASwMode;
                envData._Settings.PerformanceOptLegacyModeSOS = BaseSetting.ClientFlagsObj.PerformanceOptionAASwModeSos;
            }
            else
            {
                envData._Settings.PerformanceOptLegacyMode = BaseSetting.ClientFlagsObj.PerformanceOptionLegacyMode;
                envData._Settings.PerformanceOptLegacyModeSOS = BaseSetting.ClientFlagsObj.PerformanceOptionLegacyModeSOS;
            }
            if (Preference.EnableLegacyMode >= 0)
            {
                envData._Settings.PerformanceOptLegacyMode = Preference.EnableLegacyMode > 0;
            }
            if (Preference.EnableLegacyModeSOS >= 0)
            {
                envData._Settings.PerformanceOptLegacyModeSOS = Preference.EnableLegacyModeSOS > 0;
            }
            envData._Settings.EnableVideoCodecH265 = BaseSetting.ClientFlagsObj.EnableVideoCodecH265;
            envData._Settings.PerformanceProfile = BaseSetting.ClientFlagsObj.PerformanceProfile;
            envData._Settings.VideoProfile = GetVideoProfile(Common.TeamTypeCode.Max);
            envData._Settings.EnablePremiumRelay = IsSupportPremiumRelay();
            envData._Settings.AllowOptimize3G = BaseSetting.ClientFlagsObj.AllowOptimize3G;
            envData._Settings.ShowSolidColorBackground = BaseSetting.ClientFlagsObj.ShowSolidColorBackground;
            envData._Settings.EnableVideoPerformanceLog = Preference.EnableAutoVideoPerformanceLog;
            envData._Settings.EnableRDPPassthrough = Preference.EnableRDPPassthrough;
            envData._Settings.EnableClipboard2 = !Preference.DisableClipboard2;
            envData._Settings.EnableVideo240FPS = TeamFeaturesInfo?.IsShowTurboFps(Common.TeamTypeCode.Max, BaseSetting.IsSos) ?? false;
            envData._Settings.PerformanceOptFPS = BaseSetting.ClientFlagsObj.PerformanceOptFPS;
            envData._Settings.IsV3BackgroundMode = Preference.IsV3InBackgroundMode;
            //0 is invalid , so use 100(100%) as default
            envData._Settings.DpiScale = Preference.GetOption(SessionPreference.PreferenceOptionId.DpiScale, out var dpiScale) == 0 ? (int)dpiScale : 100;
            
            // Passing the current computer id makes IsEnableQuic re-read the per-account QUIC
            // option and store it in Preference.EnableQuicAccount.
            envData._Settings.EnableQuic = IsEnableQuic(BaseSetting.SrsUUID, BaseSetting.IsSos);
            envData._SrsSupportFeature.FileManagerSupport = (uint)(BaseSetting.ClientFlagsObj.SupportFileManager ? 1 : 0);

            envData._SrsSupportFeature.SupportAnnotation = TeamFeaturesInfo?.IsSupportViewOnlyAnnotation(Common.TeamTypeCode.Max, BaseSetting.IsSos) ?? false;

            // HideBubble is set only when policy data exists; otherwise it keeps whatever new
            // SessionEnvData holds.
            if (PolicySrc != null)
            {
                envData._Policy.HideBubble = !PolicySrc.UIControl.ShowRemoteBubble;
            }

            // Team id, team type and the multi-stream feature are filled only when feature data
            // exists. MultiVideoStream is only ever set to true here, never cleared.
            if (TeamFeaturesInfo != null)
            {
                envData._TeamInfo.Id = TeamId;
                envData._TeamInfo.Type = (int)TeamType;

                bool isSos = BaseSetting.SrsType == (int)SERVER_TYPE.SERVER_SOS;
                if (TeamFeaturesInfo.IsSupportTrueMultiMonitor(Common.TeamTypeCode.Max, isSos))
                {
                    envData._FeatureControl.MultiVideoStream = true;
                }
            }

            envData.HostTrackingCas = BaseSetting.LoginInformation.HostTrackingCas;
        }

        /// <summary>
        /// Copies a connect request into BaseSetting. Null text fields become empty,
        /// HostTrackingCas is kept when the request has none, and the display and server names fall
        /// back to the account and the computer id. Missing numeric fields get fixed defaults, -1
        /// for most.
        /// </summary>
        public void FillSessionConnectInfo(SessionConnectInfo info)
        {
            BaseSetting.LoginInformation.Host = info.CloudUrl ?? "";
            BaseSetting.LoginInformation.Account = info.SPID ?? "";
            BaseSetting.LoginInformation.Password = info.Pwd ?? "";
            BaseSetting.LoginInformation.AccessToken = info.AccessToken ?? "";
            BaseSetting.LoginInformation.Region = info.CloudRegion ?? "";
            BaseSetting.LoginInformation.CloudCapabilityHex = info.CloudCapabilityHex ?? "";
            CLogger.LOG_INFO(ModuleName, "connect info cap:{0}", BaseSetting.LoginInformation.CloudCapabilityHex);
            if (!string.IsNullOrEmpty(info.HostTrackingCas))
            {
                BaseSetting.LoginInformation.HostTrackingCas = info.HostTrackingCas;
            }
            // Any positive TwoFAVerified counts as verified; null and 0 do not.
            BaseSetting.LoginInformation.TwoFAVerified = (info.TwoFAVerified ?? 0) > 0;

            BaseSetting.DispName = info.DisplayName ?? BaseSetting.LoginInformation.Account;
            // The short name comes from the account just stored, so it has to follow the Account
            // assignment.
            BaseSetting.MyDispName = ParseMyDisplayName(BaseSetting.LoginInformation.Account);
            BaseSetting.TeamDispName = info.DisplayName ?? BaseSetting.LoginInformation.Account;
            BaseSetting.SrsUUID = info.ServerKey ?? "";
            BaseSetting.SrsType = info.ServerType ?? 0;
            BaseSetting.BeSrsType = (Common.BackendSrsType)(info.SrsType ?? 0);
            BaseSetting.RdsUUID = info.RdsUUID ?? string.Empty;
            BaseSetting.ServerName = info.ServerName ?? BaseSetting.SrsUUID;
            BaseSetting.SessionCategory = info.SessionCategory ?? -1;
            BaseSetting.SrsDevType = (DEV_TYPE)(info.DeviceType ?? 16);
            BaseSetting.ExtraCmd = info.ExtraCmd ?? -1;
            BaseSetting.TaskId = info.ScriptTaskId ?? -1;
            BaseSetting.TaskName = info.ScriptTaskName ?? string.Empty;

            // Policy and features are parsed before the preferences are re-initialised, so the
            // defaults applied afterwards see the new session's data.
            UpdatePolicySrcInfo(info.PolicySrc);
            UpdateFeaturesInfo(info.Features);

            // An RDS id, when present, takes over from the computer id as the preference key,
            // matching the reload in ImportSrsInfo.
            var sessionKeyName = string.IsNullOrEmpty(BaseSetting.RdsUUID) ? BaseSetting.SrsUUID : BaseSetting.RdsUUID;
            Preference.Init(BaseSetting.LoginInformation.Account, sessionKeyName);
            // The stored OS credential is cleared before LoadConfig, and SetDefaultValue runs last
            // so its clipboard and view-only defaults override what was loaded.
            Preference.OSCredential = null;
            Preference.LoadConfig();

            SetDefaultValue();
        }

        public string ParseMyDisplayName(string strSPID)
        {
            if (strSPID.Length > 0)
            {
                string[] spltName = strSPID.Split('@');
                if (spltName.Length > 1)
                {
                    return spltName[0];
                }
            }
            return "Administrator";
        }

        public void UpdatePolicySrcInfo(string strInfo)
        {
            // PolicySrc is replaced even when the new data is invalid, but the team settings are
            // applied only for valid data, through the overload, which assigns the same object
            // again.
            PolicySrc = new PolicySrcInfo(strInfo);
            if (PolicySrc.IsDataValid)
            {
                UpdatePolicySrcInfo(PolicySrc);
            }
        }

        /// <summary>
        /// Null or invalid policy is ignored, and the current PolicySrc stays. Otherwise the
        /// backend V4 setting is taken from the business team when its SessionInterfaceV4 is 0 or
        /// more, else from the support team. If neither qualifies, no V4 setting is written.
        /// </summary>
        public void UpdatePolicySrcInfo(PolicySrcInfo policy)
        {
            if(policy == null || !policy.IsDataValid)
            {
                return;
            }

            PolicySrc = policy;

            PolicyExperimentTeam policyExpTeam = null;
            if (PolicySrc.Experiments.BusinessTeam.SessionInterfaceV4 >= 0)
            {
                policyExpTeam = PolicySrc.Experiments.BusinessTeam;
            }
            else if (PolicySrc.Experiments.SupportTeam.SessionInterfaceV4 >= 0)
            {
                policyExpTeam = PolicySrc.Experiments.SupportTeam;
            }

            if (policyExpTeam != null)
            {
                var v4Setting = new V4Setting(policyExpTeam);
                BaseSetting.ClientFlagsObj.ExperimentV4Setting.SetV4Setting(EICSource.Backend, v4Setting);
            }

            // The lock-input flag is always written: the business team decides when its value is 0
            // or more, then the support team, otherwise false.
            bool lockInput = false;
            if (PolicySrc.Experiments.BusinessTeam.LockKeyboardMouseTouchpad >= 0)
            {
                lockInput = PolicySrc.Experiments.BusinessTeam.LockKeyboardMouseTouchpad > 0;
            }
            else if (PolicySrc.Experiments.SupportTeam.LockKeyboardMouseTouchpad >= 0)
            {
                lockInput = PolicySrc.Experiments.SupportTeam.LockKeyboardMouseTouchpad > 0;
            }
            BaseSetting.ClientFlagsObj.LockKeyboardMouseTouchpad = lockInput;

            // Ends by writing the policy's update-service choice to the registry through
            // SavePolicySRCUpdateService.
            SavePolicySRCUpdateService(PolicySrc.FeatureControl.UpdateService);
        }

        /// <summary>
        /// Unlike the policy update, invalid feature text keeps the previous TeamFeaturesInfo and
        /// only logs an error.
        /// </summary>
        public void UpdateFeaturesInfo(string strInfo)
        {
            ClientDataFeatures newFeatures = new ClientDataFeatures(strInfo);
            if (newFeatures.IsDataValid)
            {
                TeamFeaturesInfo = newFeatures;
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, " invalid features info:{0}", strInfo);
            }
        }

        /// <summary>
        /// A null or invalid object is ignored without logging.
        /// </summary>
        public void UpdateFeaturesInfo(ClientDataFeatures features)
        {
            if ((features != null) && features.IsDataValid)
            {
                TeamFeaturesInfo = features;
            }
        }

        public void ClearFeaturesAndPolicy()
        {
            TeamFeaturesInfo = null;
            PolicySrc = null;
        }

        /// <summary>
        /// Stores a local V4 setting that is available, enabled and visible, with the given theme.
        /// The View value is 1 when each new session opens in a new window and 2 otherwise.
        /// </summary>
        public void UpdateLocalEIC(ThemeMode theme, bool newWindowForNewSession)
        {
            var v4Setting = new V4Setting
            {
                Available = true,
                Enabled = true,
                Visible = true,
                Theme = (int)theme,
                View = newWindowForNewSession ? 1 : 2
            };
            BaseSetting.ClientFlagsObj.ExperimentV4Setting.SetV4Setting(EICSource.Local, v4Setting);
        }

        /// <summary>
        /// Writes the login and team ids under the base key and, when an account is known, under
        /// that account's subkey too. TeamFeaturesInfo must be non-null.
        /// </summary>
        public void SaveAccountInfo4NextAutoLogin()
        {
            var listReg = new List<string>()
            {
                Consts.REG_KEY_PATH,
            };
            if (!string.IsNullOrEmpty(BaseSetting.LoginInformation.Account))
            {
                listReg.Add($"{Consts.REG_KEY_PATH}\\{BaseSetting.LoginInformation.Account}");
            }
            foreach (var item in listReg)
            {
                BaseSetting.LoginInformation.SaveAccount2Registry(item);
                TeamFeaturesInfo.SaveTeamIDs2Registry(item);
            }
        }

        /// <summary>
        /// Stores the flag as DWORD 1 or 0 under the base key; the using block closes the key
        /// afterwards.
        /// </summary>
        public void SavePolicySRCUpdateService(bool skipUAC)
        {
            using (Utilities.CRegistry baseReg = new Utilities.CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                baseReg.SetDWordValue("UpdateServicePolicy", skipUAC ? 1 : 0);
            }
        }

        /// <summary>
        /// Non-SOS servers give None. SOS starts from Normal; service-desk categories skip the
        /// admin state, and otherwise state 1 or 2 adds the matching admin flag. A null Preference
        /// or any other state leaves just Normal.
        /// </summary>
        public Common.SosConnectType SOSConnectType
        {
            get
            {
                if (BaseSetting.SrsType != (int)SERVER_TYPE.SERVER_SOS)
                {
                    return Common.SosConnectType.None;
                }
                Common.SosConnectType type = Common.SosConnectType.Normal;
                var sosRunAsAdmin = !IsSOSServiceDesk(BaseSetting.SessionCategory) ? (Preference?.SOSConnectAsAdminState ?? 0) : 0;
                switch (sosRunAsAdmin)
                {
                    case 1:
                        type |= Common.SosConnectType.AsAdminOscBySrc;
                        break;
                    case 2:
                        type |= Common.SosConnectType.AsAdminOscBySrs;
                        break;
                    default:
                        break;
                }
                return type;
            }
        }

        /// <summary>
        /// True only for the four listed service-desk categories; every other category value,
        /// including -1, gives false.
        /// </summary>
        private bool IsSOSServiceDesk(int sessionCategory)
        {
            bool bIsServiceDesk = false;
            switch ((solmetix.Cloud.ServiceCategoryDefines)sessionCategory)
            {
                case solmetix.Cloud.ServiceCategoryDefines.SERVICE_ID_SUPPORT_SESSION:
                case solmetix.Cloud.ServiceCategoryDefines.SERVICE_ID_SERVICE_DESK_SOS_CALL:
                case solmetix.Cloud.ServiceCategoryDefines.SERVICE_ID_SERVICE_DESK_PSA_SESSION:
                case solmetix.Cloud.ServiceCategoryDefines.SERVICE_ID_SERVICE_DESK_SUPPORT_FORM:
                    bIsServiceDesk = true;
                    break;
            }
            return bIsServiceDesk;
        }

        /// <summary>
        /// Formats as "[name(uuid)]", from the current ServerName and SrsUUID.
        /// </summary>
        public string DumpLogPrefix
        {
            get
            {
                return string.Format("[{0}({1})]", BaseSetting.ServerName, BaseSetting.SrsUUID);
            }
        }

        /// <summary>
        /// Null input changes nothing. The nested Info, its notification and the access permission
        /// are read directly, so they must be present even though the device type and SrsType reads
        /// tolerate nulls.
        /// </summary>
        public void ImportSrsInfo(StreamerInfo srsInfo)
        {
            if (srsInfo == null)
            {
                return;
            }

            BaseSetting.ServerName = srsInfo.Name;
            BaseSetting.SrsDevType = srsInfo.Info?.Extra_Info?.OS ?? DEV_TYPE.DEV_TYPE_UNKNOWN;
            BaseSetting.ClientFlagsObj.SrsCapabilityHex = srsInfo.Info.CapabilityHex;
            BaseSetting.ClientFlagsObj.AggregatePermissionHex = srsInfo.AggregatePermission;
            // The numeric permission is stored as uppercase hex text, so 255 becomes "FF".
            BaseSetting.ClientFlagsObj.AccessPermissionHex = srsInfo.Info.AccessPermission.ToString("X");
            BaseSetting.ClientFlagsObj.EnableWebSocket = srsInfo.EnableWebSocket;
            BaseSetting.SessionNotificationInfo = new ApiServerInfo.SessionNotification(srsInfo.Info._SessionNotification.GetRoot());
            BaseSetting.BeSrsType = (Common.BackendSrsType)((srsInfo.Info?.SrsType == null) ? 0 : srsInfo.Info.SrsType.Value);
            // For RDS servers the preferences are reloaded only when a non-empty RDS id differs
            // from the current one, keyed the same way FillSessionConnectInfo keys them.
            if (BaseSetting.BeSrsType == Common.BackendSrsType.RDS)
            {
                if (!string.IsNullOrEmpty(srsInfo.Info?.RdsUUID) && BaseSetting.RdsUUID != srsInfo.Info.RdsUUID)
                {
                    CLogger.LOG_INFO(ModuleName, "Reload preference for rds, acc:{0},uuid:{1}>{2}", BaseSetting.LoginInformation.Account, BaseSetting.RdsUUID, srsInfo.Info.RdsUUID);
                    BaseSetting.RdsUUID = srsInfo.Info.RdsUUID;
                    Preference.Init(BaseSetting.LoginInformation.Account, BaseSetting.RdsUUID);
                    Preference.LoadConfig();
                }
            }
            BaseSetting.SessionControl = new SessionControl(srsInfo.SessionControl?.GetRoot());
        }

        /// <summary>
        /// A null or negative MaxFPS means no limit, giving true with TURBO. If the requested
        /// rate's option is within MaxFPS, that option is returned with true. Otherwise each
        /// MovePrevious(false) step lowers it until it fits, and false is returned. For example, an
        /// option numbered 4 with MaxFPS 2 steps back twice. SRSSetting must be non-null.
        /// </summary>
        public bool IsSessionSupportMaxVideoFps(int fps, out SessionPreference.VideoFps.VideoFpsOption allowdMaxFpsOption)
        {
            allowdMaxFpsOption = SessionPreference.VideoFps.VideoFpsOption.TURBO;

            if ((SRSSetting.MaxFPS == null) || (SRSSetting.MaxFPS < 0))
            {
                return true;
            }

            var fpsOption = SessionPreference.VideoFps.ToOption(fps);
            if ((int)fpsOption <= SRSSetting.MaxFPS)
            {
                allowdMaxFpsOption = fpsOption;
                return true;
            }

            allowdMaxFpsOption = fpsOption;
            do
            {
                allowdMaxFpsOption = allowdMaxFpsOption.MovePrevious(false);
            } while ((int)allowdMaxFpsOption > SRSSetting.MaxFPS);

            return false;
        }

        /// <summary>
        /// No server limit, or a muted choice, is always allowed. Otherwise the option's numeric
        /// order is compared with MaxAudio, so any option at or below the limit passes.
        /// </summary>
        public bool IsSessionSupportMaxAudio(SessionPreference.AudioQuality.AudioQualityOption option)
        {
            if ((SRSSetting.MaxAudio == null) || (option == SessionPreference.AudioQuality.AudioQualityOption.MUTE))
            {
                return true;
            }

            if (option <= (SessionPreference.AudioQuality.AudioQualityOption)SRSSetting.MaxAudio)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Reads the team's audio quality for the current SOS mode; TeamFeaturesInfo must be
        /// loaded.
        /// </summary>
        public SessionPreference.AudioQuality.AudioQualityOption GetAudioQualityOption()
        {
            return TeamFeaturesInfo.GetAudioQuality(BaseSetting.IsSos);
        }

        /// <summary>
        /// The same choice of team as TeamType, but without the +100 SOS offset or any seat checks.
        /// Outside SOS and RMM it takes the business team directly.
        /// </summary>
        public Common.SrsStbType GetTeamType()
        {
            var type = Common.SrsStbType.Unknown;
            switch ((SERVER_TYPE)BaseSetting.SrsType)
            {
                case SERVER_TYPE.SERVER_SOS:
                    type = (Common.SrsStbType)(TeamFeaturesInfo?.SupportTeam?.TeamType ?? -1);
                    if (type == Common.SrsStbType.Unknown)
                    {
                        type = (Common.SrsStbType)(TeamFeaturesInfo?.BusinessTeam?.TeamType ?? -1);
                    }
                    break;
                case SERVER_TYPE.SERVER_RMM:
                    type = (Common.SrsStbType)(TeamFeaturesInfo?.RMMTeam?.TeamType ?? -1);
                    break;
                default:
                    type = (Common.SrsStbType)(TeamFeaturesInfo?.BusinessTeam?.TeamType ?? -1);
                    break;
            }
            return type;
        }

        /// <summary>
        /// Every slot starts as Unknown and stays that way unless the team trial status is Triable
        /// or InTrial. Team types without a case below also keep all Unknown.
        /// </summary>
        public TrialType[] GetTrialFeatures(bool isInTrial = false)
        {
            TrialType[] trialFeatures = new TrialType[(int)TrialFeatureType.Max];
            for (int i = 0; i < trialFeatures.Length; i++)
            {
                trialFeatures[i] = TrialType.Unknown;
            }

            var (teamTrialStatus, _, _) = GetTeamTrialStatus();
            if (teamTrialStatus != Common.TrialStatusType.Triable &&
                teamTrialStatus != Common.TrialStatusType.InTrial)
            {
                return trialFeatures;
            }

            // The caller's isInTrial or an InTrial team makes trial features count as Supported;
            // otherwise they show as ShowTrial offers. For example, a Triable SbaSolo team with
            // isInTrial false marks VideoTMM as ShowTrial and VideoUltraHighFPS as Supported.
            TrialType showTrial = (isInTrial || teamTrialStatus == Common.TrialStatusType.InTrial) ? TrialType.Supported : TrialType.ShowTrial;

            switch (GetTeamType())
            {
                case Common.SrsStbType.StbAccessWithoutLimit:
                    trialFeatures[(int)TrialFeatureType.VideoTMM] = showTrial;
                    trialFeatures[(int)TrialFeatureType.VideoUltraHighFPS] = showTrial;
                    trialFeatures[(int)TrialFeatureType.VideoTurbo240FPS] = showTrial;
                    trialFeatures[(int)TrialFeatureType.VideoBestQuality444] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteMic] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteUsb] = showTrial;
                    trialFeatures[(int)TrialFeatureType.AudioHigh] = showTrial;
                    trialFeatures[(int)TrialFeatureType.AudioUltraHigh384] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteStylus] = showTrial;
                    break;
                case Common.SrsStbType.StbAccessWithLimit:
                    trialFeatures[(int)TrialFeatureType.VideoTMM] = showTrial;
                    trialFeatures[(int)TrialFeatureType.VideoUltraHighFPS] = showTrial;
                    trialFeatures[(int)TrialFeatureType.VideoTurbo240FPS] = showTrial;
                    trialFeatures[(int)TrialFeatureType.VideoBestQuality444] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteMic] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteUsb] = showTrial;
                    trialFeatures[(int)TrialFeatureType.AudioHigh] = showTrial;
                    trialFeatures[(int)TrialFeatureType.AudioUltraHigh384] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteStylus] = showTrial;
                    break;
                case Common.SrsStbType.StbRemoteSupport:
                    trialFeatures[(int)TrialFeatureType.VideoTMM] = showTrial;
                    trialFeatures[(int)TrialFeatureType.VideoUltraHighFPS] = showTrial;
                    trialFeatures[(int)TrialFeatureType.VideoTurbo240FPS] = TrialType.Unsupported;
                    trialFeatures[(int)TrialFeatureType.VideoBestQuality444] = TrialType.Unsupported;
                    trialFeatures[(int)TrialFeatureType.RemoteMic] = TrialType.Unsupported;
                    trialFeatures[(int)TrialFeatureType.RemoteUsb] = TrialType.Unsupported;
                    trialFeatures[(int)TrialFeatureType.AudioHigh] = showTrial;
                    trialFeatures[(int)TrialFeatureType.AudioUltraHigh384] = TrialType.Unsupported;
                    trialFeatures[(int)TrialFeatureType.RemoteStylus] = TrialType.Unsupported;
                    break;
                case Common.SrsStbType.RemoteSupportBasic:
                    trialFeatures[(int)TrialFeatureType.VideoTMM] = showTrial;
                    trialFeatures[(int)TrialFeatureType.VideoUltraHighFPS] = showTrial;
                    trialFeatures[(int)TrialFeatureType.VideoTurbo240FPS] = TrialType.Unsupported;
                    trialFeatures[(int)TrialFeatureType.VideoBestQuality444] = TrialType.Unsupported;
                    trialFeatures[(int)TrialFeatureType.RemoteMic] = TrialType.Unsupported;
                    trialFeatures[(int)TrialFeatureType.RemoteUsb] = TrialType.Unsupported;
                    trialFeatures[(int)TrialFeatureType.AudioHigh] = TrialType.Unsupported;
                    trialFeatures[(int)TrialFeatureType.AudioUltraHigh384] = TrialType.Unsupported;
                    trialFeatures[(int)TrialFeatureType.RemoteStylus] = TrialType.Unsupported;
                    break;
                case Common.SrsStbType.RemoteSupportPlus:
                    trialFeatures[(int)TrialFeatureType.VideoTMM] = TrialType.Supported;
                    trialFeatures[(int)TrialFeatureType.VideoUltraHighFPS] = showTrial;
                    trialFeatures[(int)TrialFeatureType.VideoTurbo240FPS] = TrialType.Unsupported;
                    trialFeatures[(int)TrialFeatureType.VideoBestQuality444] = TrialType.Unsupported;
                    trialFeatures[(int)TrialFeatureType.RemoteMic] = TrialType.Unsupported;
                    trialFeatures[(int)TrialFeatureType.RemoteUsb] = TrialType.Unsupported;
                    trialFeatures[(int)TrialFeatureType.AudioHigh] = showTrial;
                    trialFeatures[(int)TrialFeatureType.AudioUltraHigh384] = TrialType.Unsupported;
                    trialFeatures[(int)TrialFeatureType.RemoteStylus] = TrialType.Unsupported;
                    break;
                case Common.SrsStbType.SbaSolo:
                    trialFeatures[(int)TrialFeatureType.VideoTMM] = showTrial;
                    trialFeatures[(int)TrialFeatureType.VideoUltraHighFPS] = TrialType.Supported;
                    trialFeatures[(int)TrialFeatureType.VideoTurbo240FPS] = showTrial;
                    trialFeatures[(int)TrialFeatureType.VideoBestQuality444] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteMic] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteUsb] = showTrial;
                    trialFeatures[(int)TrialFeatureType.AudioHigh] = TrialType.Supported;
                    trialFeatures[(int)TrialFeatureType.AudioUltraHigh384] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteStylus] = showTrial;
                    break;
                case Common.SrsStbType.SbaPro:
                    trialFeatures[(int)TrialFeatureType.VideoTMM] = TrialType.Unknown;
                    trialFeatures[(int)TrialFeatureType.VideoUltraHighFPS] = TrialType.Unknown;
                    trialFeatures[(int)TrialFeatureType.VideoTurbo240FPS] = showTrial;
                    trialFeatures[(int)TrialFeatureType.VideoBestQuality444] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteMic] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteUsb] = showTrial;
                    trialFeatures[(int)TrialFeatureType.AudioHigh] = TrialType.Supported;
                    trialFeatures[(int)TrialFeatureType.AudioUltraHigh384] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteStylus] = showTrial;
                    break;
                case Common.SrsStbType.UnifyAccessSolo:
                    trialFeatures[(int)TrialFeatureType.VideoTMM] = TrialType.Supported;
                    trialFeatures[(int)TrialFeatureType.VideoUltraHighFPS] = TrialType.Supported;
                    trialFeatures[(int)TrialFeatureType.VideoTurbo240FPS] = showTrial;
                    trialFeatures[(int)TrialFeatureType.VideoBestQuality444] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteMic] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteUsb] = showTrial;
                    trialFeatures[(int)TrialFeatureType.AudioHigh] = TrialType.Supported;
                    trialFeatures[(int)TrialFeatureType.AudioUltraHigh384] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteStylus] = showTrial;
                    break;
                case Common.SrsStbType.UnifyAccessPro:
                    trialFeatures[(int)TrialFeatureType.VideoTMM] = TrialType.Supported;
                    trialFeatures[(int)TrialFeatureType.VideoUltraHighFPS] = TrialType.Supported;
                    trialFeatures[(int)TrialFeatureType.VideoTurbo240FPS] = showTrial;
                    trialFeatures[(int)TrialFeatureType.VideoBestQuality444] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteMic] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteUsb] = showTrial;
                    trialFeatures[(int)TrialFeatureType.AudioHigh] = TrialType.Supported;
                    trialFeatures[(int)TrialFeatureType.AudioUltraHigh384] = showTrial;
                    trialFeatures[(int)TrialFeatureType.RemoteStylus] = showTrial;
                    break;
            }

            // Applied after the team rules, so a Mac target marks the stylus Unsupported whatever
            // its team allowed.
            if (BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_MAC)
            {
                trialFeatures[(int)TrialFeatureType.RemoteStylus] = TrialType.Unsupported;
            }
            return trialFeatures;
        }

        /// <summary>
        /// Rebuilds the whole table on each call with isInTrial false and is true only for
        /// ShowTrial, so an InTrial team gives false here.
        /// </summary>
        public bool IsFeatureTriable(TrialFeatureType type)
        {
            return GetTrialFeatures()[(int)type] == TrialType.ShowTrial;
        }

        public bool IsTeamTrialExpired()
        {
            var (trialStatus, _, _) = GetTeamTrialStatus();
            return trialStatus == Common.TrialStatusType.Expired;
        }

        /// <summary>
        /// Rebuilds RegionInformation from the "GlobalRegion" string in the base registry key on
        /// each call.
        /// </summary>
        public void LoadRegion()
        {
            Utilities.CRegistry baseReg = new Utilities.CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH);
            string strGlobalRegion = baseReg.GetStringValue("GlobalRegion");
            RegionInformation = new RegionInfo(strGlobalRegion);
            baseReg.Dispose();
        }

        public void VerifySecureProtocol(ref string url)
        {
            if (string.IsNullOrEmpty(url))
            {
                return;
            }

            // An "http" prefix check also matches "https", so the second test on its own decides
            // the upgrade. Only the leading scheme is changed, not the rest of the string.
            if (!url.StartsWith("http") && !url.StartsWith("https"))
            {
                url = url.Insert(0, "https://");
            }
            else if (!url.StartsWith("https"))
            {
                url = "https" + url.Substring(4);
            }
        }

        /// <summary>
        /// Returns empty when no region info is loaded. A non-empty oobeLink is returned as given.
        /// Otherwise the region's web base (the login region when regionCode is empty) is forced to
        /// https and put into the add-computer URL, and the account is URL-encoded into the user
        /// query parameter.
        /// </summary>
        public string GetAddNewComputerUrl(string regionCode = "", string oobeLink = "", bool isSos = false)
        {
            string strOobeLink = string.Empty;
            if (RegionInformation != null)
            {
                if (string.IsNullOrEmpty(oobeLink))
                {
                    string strBaseUrl;
                    if (string.IsNullOrEmpty(regionCode))
                    {
                        regionCode = BaseSetting.LoginInformation.Region;
                    }
                    strBaseUrl = RegionInformation.GetWebUrl(regionCode, isSos, true);
                    VerifySecureProtocol(ref strBaseUrl);
                    strOobeLink = Consts.URL_SELRONO_SUPPORT_ADDCOMPUTER.Replace(Consts.URL_MY_SELRONO_COM, strBaseUrl) +
                        $"?user={System.Web.HttpUtility.UrlEncode(BaseSetting.LoginInformation.Account)}";
                }
                else
                {
                    strOobeLink = oobeLink;
                }
            }
            return strOobeLink;
        }

        /// <summary>
        /// The key is the account's subkey when the account is non-empty. With reload, the three
        /// team ids are read from the registry with a -1 default and the auth method with 0, and
        /// cached in BaseSetting. Either way the cached ids are returned through the refs.
        /// </summary>
        public void GetAccountTeam(ref int stbTeam, ref int sosTeam, ref int staTeam, bool reload, string account)
        {
            string strReg = Consts.REG_KEY_PATH;
            if (account != string.Empty)
            {
                strReg = strReg + "\\" + account;
            }

            if (reload)
            {
                Utilities.CRegistry baseReg = new Utilities.CRegistry(RegistryHive.CurrentUser, strReg);
                BaseSetting.TeamListInformation.STBTeam = baseReg.GetDWordValue("SPTSTBTeam", -1);
                BaseSetting.TeamListInformation.SOSTeam = baseReg.GetDWordValue("SPTSOSTeam", -1);
                BaseSetting.TeamListInformation.STATeam = baseReg.GetDWordValue("SPTSTATeam", -1);
                BaseSetting.LoginInformation.AuthMethod = (Common.CloudAuthMethod)baseReg.GetDWordValue("SPTAM", 0);
                baseReg.Dispose();
            }
            stbTeam = BaseSetting.TeamListInformation.STBTeam;
            sosTeam = BaseSetting.TeamListInformation.SOSTeam;
            staTeam = BaseSetting.TeamListInformation.STATeam;
        }

        /// <summary>
        /// Only the three cached team ids change; nothing is written to the registry here.
        /// </summary>
        public void SetAccountTeam(ref int stbTeam, ref int sosTeam, ref int staTeam, ref int authMethod, bool checkMethod = true)
        {
            BaseSetting.TeamListInformation.STBTeam = stbTeam;
            BaseSetting.TeamListInformation.SOSTeam = sosTeam;
            BaseSetting.TeamListInformation.STATeam = staTeam;
        }

        /// <summary>
        /// A computer id replaces the per-account preference with that computer's stored option, -1
        /// when missing, in SOS and non-SOS alike. The client flag for the current background mode
        /// and SOS mode is the fallback when the account value is negative; 0 forces false and a
        /// positive value true.
        /// </summary>
        public bool IsEnablePerformanceLegacyMode(string srsUuid = "")
        {
            int enableAcc = BaseSetting.IsSos ? Preference.EnableLegacyModeSOS : Preference.EnableLegacyMode;
            if (!string.IsNullOrEmpty(srsUuid))
            {
                enableAcc = Preference.GetOption(SessionPreference.PreferenceOptionId.PerformanceOptAASwModeAccount, BaseSetting.LoginInformation.Account, srsUuid, out var acc) < 0 ? -1 : (int)acc;
            }
            bool enable = false;
            if(Preference.IsV3InBackgroundMode)
            {
                if (BaseSetting.IsSos)
                {
                    enable = BaseSetting.ClientFlagsObj.PerformanceOptionAASwModeSos;
                }
                else
                {
                    enable = BaseSetting.ClientFlagsObj.PerformanceOptionAASwMode;
                }
            }
            else if (BaseSetting.IsSos)
            {
                enable = BaseSetting.ClientFlagsObj.PerformanceOptionLegacyModeSOS;
            }
            else
            {
                enable = BaseSetting.ClientFlagsObj.PerformanceOptionLegacyMode;
            }
            return enableAcc < 0 ? enable : enableAcc > 0;
        }

        public const int MAX_TIMES_RETRY_REFRESH_TOKEN = 10;
        public int TimesToRetryRefreshToken { get; set; } = 0;

        /// <summary>
        /// The counter is incremented before the test, so the first 9 calls return true and the
        /// 10th and later ones return false. Only setting TimesToRetryRefreshToken resets it.
        /// </summary>
        public bool CanKeepTryingRefreshToken()
        {
            bool bCanKeepRetrying = true;
            TimesToRetryRefreshToken++;
            if (TimesToRetryRefreshToken >= MAX_TIMES_RETRY_REFRESH_TOKEN)
            {
                bCanKeepRetrying = false;
            }
            return bCanKeepRetrying;
        }
    }
}
