using System;
using System.Collections.Generic;
using System.Text.Json;
using solmetix.Common;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Sessions;
using solmetix.Utilities;

namespace solmetix.ViewModel
{
    /// <summary>
    /// The user's preferences, kept under the client's registry key (Consts.REG_KEY_PATH\Preference):
    /// one value per option, named after it; per-account and per-computer options are named
    /// "option|account|key". Values are read once (LoadConfig) and written by the Save methods.
    /// Stored credentials (OS account, security code) are written protected only (IRISUtil): this
    /// build has no key for that, so they are kept for the session and not stored.
    /// </summary>
    public partial class SessionPreference : ILogSource
    {
        public string ModuleName => "Preference";
        const string REG_SUB_KEY = "Preference";

        public enum PreferenceOptionId
        {
            Theme,
            NewSessionToTab,
            DefaultClipboardSyncUnattended,
            DefaultClipboardSyncAttended,
            DefaultFullControlUnattended,
            DefaultFullControlAttended,
            AllowUsageTracking,
            AutoPopSessionNote,
            AllowScreenSaver,
            EnableAutoEdgePanning,
            EnableFIPS,
            ShowSolidColorBackground,
            AllowOptimize3G,
            KeyboardMapping2_SRC,
            Minimize2Tray,
            ShowInboxUI,
            EnableNotificationSound,
            GroupExpand,
            GroupExpandState,
            EnableVideoCodecH265,
            PerformanceOptFps,
            PerformanceProfile,
            PerformanceOptAASwMode,
            PerformanceOptAASwModeSos,
            PerformanceOptAASwModeAccount,
            SessionRecordingAutoStart,
            SessionRecordingFilePath,
            SessionRecordingMaxSize,
            SessionRecordingCodec,
            EnableQuic,
            EnableSosQuic,
            EnableQuicAccount,
            ShowDiagnosticTool,
            DisplayMethod,
            VideoDataFormat,
            DpiScale,
            LastInviteTemplateId,
            PreferredCameraForRemote,
            PrintScreenBehavior,
        }

        public enum Result
        {
            SUCCESS = 0,
            NOT_FOUND = -1,
            FAILED = -2,
        }

        private readonly Dictionary<string, object> _values = new Dictionary<string, object>();

        public string Account { get; private set; }
        public string SrsUUID { get; private set; }

        public SessionPreference(string account, string uuid)
        {
            Account = account ?? string.Empty;
            SrsUUID = uuid ?? string.Empty;
            LoadConfig();
        }

        public void Init(string account, string uuid = null)
        {
            Account = account ?? string.Empty;
            if (uuid != null)
                SrsUUID = uuid;
            LoadConfig();
        }

        /// <summary>
        /// Reads every stored value again.
        /// </summary>
        public void LoadConfig()
        {
            lock (_values)
            {
                _values.Clear();
                try
                {
                    using (CRegistry reg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
                    {
                        if (!reg.SetSubKey(REG_SUB_KEY))
                            return;
                        using (var key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Consts.REG_KEY_PATH + "\\" + REG_SUB_KEY))
                        {
                            foreach (string name in key?.GetValueNames() ?? new string[0])
                            {
                                if (reg.GetValue(name, out object v))
                                    _values[name] = v;
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    CLogger.LOG_ERR(ModuleName, "load failed: {0}", e.Message);
                }
            }
        }

        private T Get<T>(string name, T def)
        {
            lock (_values)
            {
                if (!_values.TryGetValue(name, out object v) || v == null)
                    return def;
                try
                {
                    Type t = Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T);
                    if (v is T tv)
                        return tv;
                    if (t.IsEnum)
                        return (T)Enum.ToObject(t, Convert.ToInt64(v));
                    if (t == typeof(bool))
                        return (T)(object)(Convert.ToInt64(v) != 0);
                    return (T)Convert.ChangeType(v, t);
                }
                catch
                {
                    return def;
                }
            }
        }

        private void Set(string name, object value)
        {
            lock (_values)
            {
                _values[name] = value;
            }
        }

        /// <summary>
        /// Writes the named values as they are now: bool and enum values as DWORD, text as a string.
        /// </summary>
        private int Persist(params string[] names)
        {
            try
            {
                using (CRegistry reg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, Consts.REG_KEY_PATH + "\\" + REG_SUB_KEY))
                {
                    foreach (string name in names)
                    {
                        object v;
                        lock (_values)
                        {
                            if (!_values.TryGetValue(name, out v))
                                continue;
                        }
                        if (v == null)
                            reg.DeleteValue(name);
                        else if (v is string s)
                            reg.SetStringValue(name, s);
                        else if (v is bool b)
                            reg.SetDWordValue(name, b ? 1 : 0);
                        else
                            reg.SetDWordValue(name, Convert.ToInt32(v));
                    }
                }
                return (int)Result.SUCCESS;
            }
            catch (Exception e)
            {
                CLogger.LOG_ERR(ModuleName, "save failed: {0}", e.Message);
                return (int)Result.FAILED;
            }
        }

        private static string OptionName(PreferenceOptionId id, string account, string key)
        {
            return $"{id}|{account}|{key}";
        }

        #region options
        public int SaveOption(PreferenceOptionId id)
        {
            if (id == PreferenceOptionId.SessionRecordingFilePath)
                Set(id.ToString(), SessionRecordingInformation.Path);
            return Persist(id.ToString());
        }

        /// <summary>
        /// The process's ClientFlags (SessionDataModel sets it). The options below are its members,
        /// read by ClientFlags.Init under its own value names: SaveOption stores them through
        /// ClientFlags.SaveOption, with the value the options' setters have given the member.
        /// </summary>
        public ClientFlags ClientFlagsObj { get; set; }

        private static readonly Dictionary<PreferenceOptionId, ClientFlags.OptionId> ClientFlagsOptions = new Dictionary<PreferenceOptionId, ClientFlags.OptionId>
        {
            { PreferenceOptionId.EnableFIPS, ClientFlags.OptionId.EnableFIPS },
            { PreferenceOptionId.ShowSolidColorBackground, ClientFlags.OptionId.ShowSolidColorBackground },
            { PreferenceOptionId.AllowOptimize3G, ClientFlags.OptionId.AllowOptimize3G },
            { PreferenceOptionId.EnableVideoCodecH265, ClientFlags.OptionId.EnableVideoCodecH265 },
            { PreferenceOptionId.PerformanceOptFps, ClientFlags.OptionId.PerformanceOptFPS },
            { PreferenceOptionId.PerformanceProfile, ClientFlags.OptionId.PerformanceProfile },
            { PreferenceOptionId.PerformanceOptAASwMode, ClientFlags.OptionId.PerformanceOptionAASwMode },
            { PreferenceOptionId.PerformanceOptAASwModeSos, ClientFlags.OptionId.PerformanceOptionAASwModeSos },
        };

        public int SaveOption(PreferenceOptionId id, object value)
        {
            if (ClientFlagsObj != null && ClientFlagsOptions.TryGetValue(id, out ClientFlags.OptionId flagId))
            {
                ClientFlagsObj.SaveOption(flagId);
                return (int)Result.SUCCESS;
            }
            Set(id.ToString(), value);
            return Persist(id.ToString());
        }

        public int SaveOption(PreferenceOptionId id, string account, string key, object value)
        {
            string name = OptionName(id, account, key);
            Set(name, value);
            return Persist(name);
        }

        public int GetOption(PreferenceOptionId id, out object value)
        {
            lock (_values)
            {
                return _values.TryGetValue(id.ToString(), out value) ? (int)Result.SUCCESS : (int)Result.NOT_FOUND;
            }
        }

        public int GetOption(PreferenceOptionId id, string account, string key, out object value)
        {
            lock (_values)
            {
                return _values.TryGetValue(OptionName(id, account, key), out value) ? (int)Result.SUCCESS : (int)Result.NOT_FOUND;
            }
        }
        #endregion

        #region general
        public bool IsV3InBackgroundMode { get => Get(nameof(IsV3InBackgroundMode), false); set => Set(nameof(IsV3InBackgroundMode), value); }
        public void SaveV3BackgroundMode(bool value) { IsV3InBackgroundMode = value; Persist(nameof(IsV3InBackgroundMode)); }

        public ThemeMode Theme { get => Get(nameof(PreferenceOptionId.Theme), ThemeMode.Default); set => Set(nameof(PreferenceOptionId.Theme), (uint)value); }
        public ThemeMode GetTheme() => Theme;

        public bool NewSessionToTab { get => Get(nameof(PreferenceOptionId.NewSessionToTab), false); set => Set(nameof(PreferenceOptionId.NewSessionToTab), value); }
        public bool ShowInboxUI { get => Get(nameof(PreferenceOptionId.ShowInboxUI), true); set => Set(nameof(PreferenceOptionId.ShowInboxUI), value); }
        public bool AutoPopSessionNote { get => Get(nameof(PreferenceOptionId.AutoPopSessionNote), false); set => Set(nameof(PreferenceOptionId.AutoPopSessionNote), value); }
        public bool AllowScreenSaver { get => Get(nameof(PreferenceOptionId.AllowScreenSaver), false); set => Set(nameof(PreferenceOptionId.AllowScreenSaver), value); }
        public bool AllowUsageTracking { get => Get(nameof(PreferenceOptionId.AllowUsageTracking), true); set => Set(nameof(PreferenceOptionId.AllowUsageTracking), value); }
        public bool EnableAutoEdgePanning { get => Get(nameof(PreferenceOptionId.EnableAutoEdgePanning), true); set => Set(nameof(PreferenceOptionId.EnableAutoEdgePanning), value); }
        public int PrintScreenBehavior { get => Get(nameof(PreferenceOptionId.PrintScreenBehavior), 0); set => Set(nameof(PreferenceOptionId.PrintScreenBehavior), value); }
        public bool Minimize2TrayWhenClose { get => Get(nameof(PreferenceOptionId.Minimize2Tray), false); set => Set(nameof(PreferenceOptionId.Minimize2Tray), value); }
        public bool EnableNotificationSound { get => Get(nameof(PreferenceOptionId.EnableNotificationSound), true); set => Set(nameof(PreferenceOptionId.EnableNotificationSound), value); }
        public bool ShowDiagnosticTool { get => Get(nameof(PreferenceOptionId.ShowDiagnosticTool), false); set => Set(nameof(PreferenceOptionId.ShowDiagnosticTool), value); }
        public int DisplayMethod { get => Get(nameof(PreferenceOptionId.DisplayMethod), 0); set => Set(nameof(PreferenceOptionId.DisplayMethod), value); }
        public int VideoDataFormat { get => Get(nameof(PreferenceOptionId.VideoDataFormat), 0); set => Set(nameof(PreferenceOptionId.VideoDataFormat), value); }
        public PPClipboardSyncDirection DefaultClipboardSyncAttended { get => Get(nameof(PreferenceOptionId.DefaultClipboardSyncAttended), PPClipboardSyncDirection.BothOn); set => Set(nameof(PreferenceOptionId.DefaultClipboardSyncAttended), (int)value); }
        public PPClipboardSyncDirection DefaultClipboardSyncUnattended { get => Get(nameof(PreferenceOptionId.DefaultClipboardSyncUnattended), PPClipboardSyncDirection.BothOn); set => Set(nameof(PreferenceOptionId.DefaultClipboardSyncUnattended), (int)value); }
        public bool DefaultFullControlAttended { get => Get(nameof(PreferenceOptionId.DefaultFullControlAttended), true); set => Set(nameof(PreferenceOptionId.DefaultFullControlAttended), value); }
        public bool DefaultFullControlUnattended { get => Get(nameof(PreferenceOptionId.DefaultFullControlUnattended), true); set => Set(nameof(PreferenceOptionId.DefaultFullControlUnattended), value); }

        public bool StayLoggedIn { get => Get(nameof(StayLoggedIn), false); set => Set(nameof(StayLoggedIn), value); }
        public void SaveStayLoggedIn(bool value) { Set(nameof(StayLoggedIn), value); Persist(nameof(StayLoggedIn)); }

        public bool AllowUpdatingDimension { get; set; } = true;
        #endregion

        #region connection
        public int EnableQuic { get => Get(nameof(PreferenceOptionId.EnableQuic), 1); set => Set(nameof(PreferenceOptionId.EnableQuic), value); }
        public int EnableSosQuic { get => Get(nameof(PreferenceOptionId.EnableSosQuic), 1); set => Set(nameof(PreferenceOptionId.EnableSosQuic), value); }
        public int EnableQuicAccount { get => Get(nameof(PreferenceOptionId.EnableQuicAccount), -1); set => Set(nameof(PreferenceOptionId.EnableQuicAccount), value); }
        public bool EnablePremiumRelay { get => Get(nameof(EnablePremiumRelay), true); set => Set(nameof(EnablePremiumRelay), value); }
        public bool EnableWebSocket { get => Get(nameof(EnableWebSocket), false); set => Set(nameof(EnableWebSocket), value); }
        public bool RelayBridge { get => Get(nameof(RelayBridge), false); set => Set(nameof(RelayBridge), value); }
        public bool EnableSSLSNI { get => Get(nameof(EnableSSLSNI), false); set => Set(nameof(EnableSSLSNI), value); }
        public bool EnableIPV6 { get => Get(nameof(EnableIPV6), false); set => Set(nameof(EnableIPV6), value); }
        public bool EnableAutoVideoPerformanceLog { get => Get(nameof(EnableAutoVideoPerformanceLog), false); set => Set(nameof(EnableAutoVideoPerformanceLog), value); }
        public bool EnableRDPPassthrough { get => Get(nameof(EnableRDPPassthrough), false); set => Set(nameof(EnableRDPPassthrough), value); }
        public int EnableLegacyMode { get => Get(nameof(EnableLegacyMode), 0); set => Set(nameof(EnableLegacyMode), value); }
        public int EnableLegacyModeSOS { get => Get(nameof(EnableLegacyModeSOS), 0); set => Set(nameof(EnableLegacyModeSOS), value); }
        public int AVSyncDiffTimeForRelay { get => Get(nameof(AVSyncDiffTimeForRelay), 300); set => Set(nameof(AVSyncDiffTimeForRelay), value); }
        public int AVSyncDiffTimeForLAN { get => Get(nameof(AVSyncDiffTimeForLAN), 150); set => Set(nameof(AVSyncDiffTimeForLAN), value); }
        public int SOSConnectAsAdminState { get => Get(nameof(SOSConnectAsAdminState), 0); set => Set(nameof(SOSConnectAsAdminState), value); }
        public void SaveSOSConnectAsAdminState(int value) { Set(nameof(SOSConnectAsAdminState), value); Persist(nameof(SOSConnectAsAdminState)); }
        #endregion

        #region in session
        public bool EnableClibpardSync { get => Get(nameof(EnableClibpardSync), true); set => Set(nameof(EnableClibpardSync), value); }
        public bool ClipboardSyncUpstream { get => Get(nameof(ClipboardSyncUpstream), true); set => Set(nameof(ClipboardSyncUpstream), value); }
        public bool ClipboardSyncDownstream { get => Get(nameof(ClipboardSyncDownstream), true); set => Set(nameof(ClipboardSyncDownstream), value); }
        public void SaveClipboardSync() => Persist(nameof(ClipboardSyncUpstream), nameof(ClipboardSyncDownstream));
        public bool DisableClipboard2 { get => Get(nameof(DisableClipboard2), false); set => Set(nameof(DisableClipboard2), value); }

        public int RelayFPS { get => Get(nameof(RelayFPS), 30); set => Set(nameof(RelayFPS), value); }
        public int LanFPS { get => Get(nameof(LanFPS), 60); set => Set(nameof(LanFPS), value); }
        public void SaveRelayFPS() => Persist(nameof(RelayFPS));
        public void SaveLanFPS() => Persist(nameof(LanFPS));

        public uint MonitorMode { get => Get(nameof(MonitorMode), 0u); set => Set(nameof(MonitorMode), value); }
        public void SaveMonitorMode() => Persist(nameof(MonitorMode));

        public EnumResolutions SrsResolutionIndex { get => Get(nameof(SrsResolutionIndex), default(EnumResolutions)); set => Set(nameof(SrsResolutionIndex), value); }
        public ResolutionInfo SrsResolutionInfo { get; set; }
        public ResolutionInfo GetResolution() => SrsResolutionInfo;
        public EnumResolutions LoadResolution(string uuid) => Get(nameof(SrsResolutionIndex) + "|" + uuid, default(EnumResolutions));
        public void SaveResolution(EnumResolutions value, string uuid) { Set(nameof(SrsResolutionIndex) + "|" + uuid, value); Persist(nameof(SrsResolutionIndex) + "|" + uuid); }

        public bool KeyboardMapping2 { get => Get(nameof(PreferenceOptionId.KeyboardMapping2_SRC), false); set => Set(nameof(PreferenceOptionId.KeyboardMapping2_SRC), value); }
        public void SaveKeyboardMapping() => Persist(nameof(PreferenceOptionId.KeyboardMapping2_SRC));
        public bool RemapCtrlKey { get => Get(nameof(RemapCtrlKey), false); set => Set(nameof(RemapCtrlKey), value); }
        public bool EnablekbSystShortcut { get => Get(nameof(EnablekbSystShortcut), true); set => Set(nameof(EnablekbSystShortcut), value); }
        public bool EnablekbReleasingShortcut { get => Get(nameof(EnablekbReleasingShortcut), true); set => Set(nameof(EnablekbReleasingShortcut), value); }
        public bool EnableKbValronixShortcut { get => Get(nameof(EnableKbValronixShortcut), true); set => Set(nameof(EnableKbValronixShortcut), value); }
        public void SaveKbShortcuts() => Persist(nameof(EnablekbSystShortcut), nameof(EnablekbReleasingShortcut), nameof(EnableKbValronixShortcut));

        public bool EnableRemoteStylus { get => Get(nameof(EnableRemoteStylus), false); set => Set(nameof(EnableRemoteStylus), value); }
        public void SetRemoteStylus(bool value) => Set(nameof(EnableRemoteStylus), value);
        public void SaveRemoteStylus() => Persist(nameof(EnableRemoteStylus));

        public bool ShowLocalCursor { get => Get(nameof(ShowLocalCursor), false); set => Set(nameof(ShowLocalCursor), value); }
        public int ShowLocalCursorAccount { get => Get(nameof(ShowLocalCursorAccount) + "|" + Account, -1); set => Set(nameof(ShowLocalCursorAccount) + "|" + Account, value); }
        public bool ShowRemoteCursor { get => Get(nameof(ShowRemoteCursor), true); set => Set(nameof(ShowRemoteCursor), value); }
        public int ShowRemoteCursorAccount { get => Get(nameof(ShowRemoteCursorAccount) + "|" + Account, -1); set => Set(nameof(ShowRemoteCursorAccount) + "|" + Account, value); }

        /// <summary>
        /// The hardware ids of the USB devices to redirect by themselves (stored separated by ';').
        /// </summary>
        public List<string> AutoRedirectDevices => new List<string>(Get(nameof(AutoRedirectDevices), string.Empty).Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries));
        public void SwitchAutoRedirect(string hardwareId, bool isAuto)
        {
            var ids = AutoRedirectDevices;
            ids.Remove(hardwareId);
            if (isAuto)
                ids.Add(hardwareId);
            Set(nameof(AutoRedirectDevices), string.Join(";", ids));
            Persist(nameof(AutoRedirectDevices));
        }

        public string SSHOSCJsonInfo { get => Get(nameof(SSHOSCJsonInfo), string.Empty); set => Set(nameof(SSHOSCJsonInfo), value); }

        public AudioQuality AudioQualitySettings { get; } = new AudioQuality();
        public void SaveAudioQuality() { Set(nameof(AudioQualitySettings), (int)AudioQualitySettings.qualityOption); Persist(nameof(AudioQualitySettings)); }

        public QualityIndicator QualityIndicatorSettings { get; } = new QualityIndicator();
        public SessionRecording SessionRecordingInformation => _recording ?? (_recording = new SessionRecording(this));
        private SessionRecording _recording;
        public SosBoard SosBoardPreferences { get; } = new SosBoard();
        #endregion

        #region computer list
        public uint StatusFilter { get => Get(nameof(StatusFilter), 0u); set => Set(nameof(StatusFilter), value); }
        public void SaveStatusFilter(long flag) { Set(nameof(StatusFilter), (uint)flag); Persist(nameof(StatusFilter)); }
        public uint SearchFilter { get => Get(nameof(SearchFilter), 0u); set => Set(nameof(SearchFilter), value); }
        public void SaveSearchFilter(long flag) { Set(nameof(SearchFilter), (uint)flag); Persist(nameof(SearchFilter)); }
        public bool SortGroupAscending { get => Get(nameof(SortGroupAscending), true); set => Set(nameof(SortGroupAscending), value); }
        public bool SortServerAscending { get => Get(nameof(SortServerAscending), true); set => Set(nameof(SortServerAscending), value); }
        public uint SortServerType { get => Get(nameof(SortServerType), 0u); set => Set(nameof(SortServerType), value); }
        public void SaveSortType() => Persist(nameof(SortGroupAscending), nameof(SortServerAscending), nameof(SortServerType));
        public bool IsScheduleAccessMode { get => Get(nameof(IsScheduleAccessMode), false); set => Set(nameof(IsScheduleAccessMode), value); }
        public void SaveScheduleAccessMode() => Persist(nameof(IsScheduleAccessMode));

        public ComputerListViewConfig SrsViewConfig
        {
            get
            {
                string json = Get(nameof(SrsViewConfig), string.Empty);
                try
                {
                    return string.IsNullOrEmpty(json) ? null : JsonSerializer.Deserialize<ComputerListViewConfig>(json);
                }
                catch (Exception)
                {
                    return null;
                }
            }
        }

        public void SaveComputerListColumns(ComputerListViewConfig viewConfig)
        {
            Set(nameof(SrsViewConfig), JsonSerializer.Serialize(viewConfig));
            Persist(nameof(SrsViewConfig));
        }
        #endregion

        #region window dimensions
        private readonly Dictionary<string, SessionDimension> _dimensions = new Dictionary<string, SessionDimension>();

        private static string DimensionName(uint windowId, SessionTypeDefs type) => $"Dimension|{(int)type}|{windowId}";

        /// <summary>
        /// The saved placement of a window ("x,y,w,h,flags,zoom"), or null.
        /// </summary>
        public SessionDimension? GetDimension(uint windowId, SessionTypeDefs type)
        {
            string name = DimensionName(windowId, type);
            if (_dimensions.TryGetValue(name, out var d))
                return d;
            string[] p = Get(name, string.Empty).Split(',');
            if (p.Length == 6 && double.TryParse(p[0], out double x) && double.TryParse(p[1], out double y) &&
                double.TryParse(p[2], out double w) && double.TryParse(p[3], out double h) &&
                uint.TryParse(p[4], out uint f) && uint.TryParse(p[5], out uint zoom))
            {
                var rect = new System.Windows.Rect(x, y, w, h);
                return new SessionDimension(rect, rect, f, zoom);
            }
            return null;
        }

        public void UpdateDimension(uint windowId, System.Windows.Rect restoredRect, System.Windows.Rect rect, uint flags, uint zoomScale, SessionTypeDefs type)
        {
            if (!AllowUpdatingDimension)
                return;
            _dimensions[DimensionName(windowId, type)] = new SessionDimension(restoredRect, rect, flags, zoomScale);
        }

        public void SaveDimensions(SessionTypeDefs type)
        {
            var names = new List<string>();
            foreach (var pair in _dimensions)
            {
                if (!pair.Key.StartsWith($"Dimension|{(int)type}|"))
                    continue;
                var r = pair.Value.UIPos;
                Set(pair.Key, $"{r.X},{r.Y},{r.Width},{r.Height},{pair.Value.Flags},{pair.Value.ZoomScale}");
                names.Add(pair.Key);
            }
            Persist(names.ToArray());
        }
        #endregion

        #region credentials
        /// <summary>
        /// The OS account for the computer; kept for this session only (see the class remarks).
        /// </summary>
        public OSCredential OSCredential { get; set; }
        public OSCredential GetOSCredential() => OSCredential ?? new OSCredential();
        public void UpdateOSCredential(OSCredential credential) { OSCredential = credential; }
        public void SaveOSCredential() => SaveProtected(nameof(OSCredential));
        public void SaveSSHOSCredential() => SaveProtected(nameof(SSHOSCJsonInfo));
        public void ClearOSCredential(string srsUuid) { OSCredential = null; }

        private string _securityCode = string.Empty;
        public string GetSecurityCode() => _securityCode;
        public void UpdateSecurityCode(string code) { _securityCode = code ?? string.Empty; }
        public void SaveSecurityCode() => SaveProtected("SecurityCode");
        public void ClearSecurityCode(string srsUuid) { _securityCode = string.Empty; }

        private void SaveProtected(string what)
        {
            if (IRISUtil.DpapiEncryptData(new byte[0], IRISUtil.VerKey.Ver.DEFAULT, 1) == null)
                CLogger.LOG_WARN(ModuleName, "{0} is not stored: it can't be protected", what);
        }
        #endregion

        public partial class AudioQuality
        {
            public AudioQualityOption qualityOption = AudioQualityOption.MEDIUM;
            public bool isMute = false;
            public bool isMenuDisabled = false;

            /// <summary>
            /// The option of an audio bit rate (bit/s) as the streamer reports it: 256k and 384k are
            /// the two ultra-high steps; the lower bounds are this build's own.
            /// </summary>
            public static bool BitrateToOption(uint bitrate, out AudioQualityOption option)
            {
                option = AudioQualityOption.MEDIUM;
                if (bitrate == 0)
                    return false;
                if (bitrate >= 384000) option = AudioQualityOption.ULTRAHIGH_384K;
                else if (bitrate >= 256000) option = AudioQualityOption.ULTRAHIGH_256K;
                else if (bitrate >= 128000) option = AudioQualityOption.HIGH;
                else if (bitrate >= 64000) option = AudioQualityOption.MEDIUM;
                else option = AudioQualityOption.LOW;
                return true;
            }
        }

        public class QualityIndicator
        {
            public WarningBarState State { get; set; } = WarningBarState.Off;
            public bool HideUIUntilEndOfSession { get; set; } = false;
            // Network quality thresholds (ms, counts); this build's defaults.
            public int WarningMsgCoolDownTime { get; set; } = 60;
            public int ToleranceOfPingTime { get; set; } = 300;
            public int AccetablePingTime { get; set; } = 150;
            public int PingAmountForTriggering { get; set; } = 5;
            public int ThresholdWeak { get; set; } = 50;
            public int ThresholdStrong { get; set; } = 80;
        }

        /// <summary>
        /// The recording options as the options page saves them.
        /// </summary>
        public class SessionRecording
        {
            private readonly SessionPreference _pref;
            public SessionRecording(SessionPreference pref) { _pref = pref; }

            public bool AutoStart
            {
                get => _pref.Get(nameof(PreferenceOptionId.SessionRecordingAutoStart), false);
                set => _pref.Set(nameof(PreferenceOptionId.SessionRecordingAutoStart), value);
            }
            public string DefaultPath => System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyVideos), "Selrono");
            public string Path
            {
                get => _pref.Get(nameof(PreferenceOptionId.SessionRecordingFilePath), string.Empty);
                set => _pref.Set(nameof(PreferenceOptionId.SessionRecordingFilePath), value);
            }
            public int MaxSize
            {
                get => _pref.Get(nameof(PreferenceOptionId.SessionRecordingMaxSize), 0);
                set => _pref.Set(nameof(PreferenceOptionId.SessionRecordingMaxSize), value);
            }
            public bool VP9
            {
                get => _pref.Get(nameof(PreferenceOptionId.SessionRecordingCodec), 0) == 1;
                set => _pref.Set(nameof(PreferenceOptionId.SessionRecordingCodec), value ? 1 : 0);
            }
            /// <summary>
            /// The client (UUID) that records no sessions.
            /// </summary>
            public string SrcUUIDExemption => _pref.Get(nameof(SrcUUIDExemption), string.Empty);
        }

        public class VideoFps
        {
            /// <summary>
            /// The frame-rate choices, numbered as the options page lists them (TURBO is "warp").
            /// </summary>
            public enum VideoFpsOption
            {
                LOW = 0,
                MID = 1,
                HIGH = 2,
                ULTRAHIGH = 3,
                TURBO = 10,
            }

            /// <summary>
            /// The option of a frame rate: 60 is ultra high and 240 turbo (as the session menus
            /// read them); the lower steps are this build's own.
            /// </summary>
            public static VideoFpsOption ToOption(int fps)
            {
                if (fps >= 240) return VideoFpsOption.TURBO;
                if (fps >= 60) return VideoFpsOption.ULTRAHIGH;
                if (fps >= 30) return VideoFpsOption.HIGH;
                if (fps >= 20) return VideoFpsOption.MID;
                return VideoFpsOption.LOW;
            }
        }

        public class SosBoard
        {
            public bool RestorePreference { get; set; } = false;
        }
    }
}
