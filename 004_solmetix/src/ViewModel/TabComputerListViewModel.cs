/*
 * Dispatches backtick-delimited commands from the computer list view, builds display text from
 * server status replies, filters list rows and sets up the sort rules. Each handler splits its
 * command on "``" and reads its arguments from sections[1] and sections[2]. Gear settings for one
 * device are filled in two queued steps: the first shows loading, and the second merges server
 * data with the cached streamer entry and then hides loading. The sort handlers edit the keyed
 * sort descriptions, then re-attach the source, then update the sorting menu, the saved preference
 * and the header icon, in that order. RootFilter runs the registered filters first and GroupFilter
 * only on rows that pass them.
 */
using static solmetix.ViewModel.SessionPreference;
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.IO;
using System.Runtime.InteropServices;
using System.Net.Http;
using System.ComponentModel;
using System.Text.RegularExpressions;

using solmetix.Flows;
using solmetix.Iris;
using solmetix.Common;
using solmetix.Common.ToolSession;
using static solmetix.Common.ToolSession.APIDataComputerList;
using solmetix.Log;
using solmetix.Cloud;
using solmetix.Properties;
using solmetix.Utilities;
using common.Utilities;
using ChromeTabs;

using System.Windows.Input;
using System.Windows.Threading;

namespace solmetix.ViewModel
{
    public partial class TabComputerList : TabNotificationSession, ITabContentTask, IThemeAware
    {
        #region Message Commands Handler

        /*
         * cmd:"id``0``", just show left page
         * cmd:"id``1``1", show right side loading
         * cmd:"id``1``0", show left page
         */
        private void HandleGearSettingsCommand(string cmd)
        {
            // Split keeps empty entries, so positions stay fixed. For example, "X``abc``1" gives
            // ["X","abc","1"]: sections[1] is the device id looked up below and sections[2] is the
            // stay-on-page flag.
            string[] sections = cmd.Split(new string[] { "``" }, StringSplitOptions.None);
            if (sections.Length > 1)
            {
                // A missing, empty, non-numeric or non-positive third section leaves this false,
                // so the settings page is opened.
                var gearPageStays = false;

                if (sections.Length > 2 && !string.IsNullOrEmpty(sections[2]) && Int32.TryParse(sections[2], out int can_show_sc))
                {
                    if (can_show_sc > 0)
                    {
                        gearPageStays = true;
                    }
                }

                // Two steps are pushed in order. The first resets GearSettings and shows the
                // loading state. The second loads data for sections[1] and ends by hiding the
                // loading state.
                var eventQueue = new SequentialUIEvents();
                eventQueue
                    .Push(() =>
                    {
                        // Reset runs before any field is assigned, so the assignments in the next
                        // step start from a cleared GearSettings rather than the previously shown
                        // device.
                        GearSettings.Reset();
                        GearSettings.OnShowLoading?.Invoke(true);
                        if (false == gearPageStays)
                        {
                            // The second argument of 1 is passed as is. This call is skipped when
                            // the third command section asked the current page to stay.
                            OnShowSettings?.Invoke(true, 1);
                        }
                    })
                    .Push(async () =>
                    {
                        // update database from server information                            
                        ComputerListData.SRServer srv = null;
                        StreamerDetails srs = null;

                        // Without a DashboardTask, srv stays null and the field-filling block
                        // further down is skipped, but the final binding and hide-loading calls
                        // still run.
                        if (BackgroundTask is DashboardTask dashboardTask)
                        {
                            srv = dashboardTask.ClientDataObj.GetStreamerInfo(sections[1]);
                            if (null != srv)
                            {
                                GearSettings.Name = srv.Name;
                                GearSettings.HostName = srv.HostName;
                                GearSettings.UUID = srv.DevUUID;
                                GearSettings.BESrsType = srv.SrsType ?? 0;
                                GearSettings.SrsVersion = srv.Version;
                                GearSettings.WanIP = srv.PublicIP;
                                GearSettings.LanIP = srv.PrivateIP;

                                // A device with an RdsUuid uses the Rds layout and takes that id
                                // as its UUID, and no server details are fetched. Otherwise the
                                // default layout is used and the server is queried by DevUUID.
                                if (string.IsNullOrEmpty(srv.RdsUuid))
                                {
                                    GearSettings.Layout = GearSettingsViewModel.PageLayout.Default;

                                    var code = 0;
                                    ApiResultBase result = null;
                                    (_, code, result) = await dashboardTask.StreamerDetails(srv.DevUUID);

                                    // Server-side fields are filled only when the code is 20200
                                    // and the result is an ApiResultServer. Any other outcome
                                    // leaves them as they were after Reset.
                                    if (code == 20200)
                                    {
                                        if (result is ApiResultServer apiResultServer)
                                        {
                                            GearSettings.DeployedType = apiResultServer.Data.ServerInfo.SPID;
                                            GearSettings.OSVersion = apiResultServer.Data.ServerInfo.OSVersion;
                                            GearSettings.UserActivity = GetUserActivityString(srv, apiResultServer);
                                            GearSettings.ImportLastSessions(apiResultServer);
                                            GearSettings.IsOnline = apiResultServer.Data.ServerInfo.Online;

                                            GearSettings.ImportStatus(apiResultServer);
                                            GearSettings.SetActions(apiResultServer);
                                            GearSettings.CurrentSessions = apiResultServer.Data.ServerInfo.CurrentSessions.Count;
                                            // This overwrites the version copied from srv above,
                                            // so the server's value wins whenever the fetch
                                            // succeeds.
                                            GearSettings.SrsVersion = apiResultServer.Data.ServerInfo.Version;
                                            // When the upgrade result parses to true, the upgrade
                                            // loading indicator is hidden here.
                                            if (GearSettings.ParseSrsUpgradeResult(apiResultServer, false))
                                            {
                                                GearSettings.OnShowUpgradeLoading?.Invoke(false);
                                            }

                                            // The cached streamer entry with the same device id is
                                            // refreshed with the server's version, name, host name
                                            // and online state. The first match is kept in srs, so
                                            // the fallback lookup below is skipped.
                                            var streamerInfo = VirtualStreamerCollection.GetStreamerInfo(sections[1], ClientData.TypeOfUniqueID.Device);
                                            if (streamerInfo.Count() > 0)
                                            {
                                                srs = streamerInfo.First();
                                                srs.SrsVersion = apiResultServer.Data.ServerInfo.Version;
                                                srs.Name = apiResultServer.Data.ServerInfo.Name;
                                                srs.DeviceName = apiResultServer.Data.ServerInfo.HostName;
                                                srs.IsOnline = apiResultServer.Data.ServerInfo.Online;
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    GearSettings.Layout = GearSettingsViewModel.PageLayout.Rds;
                                    GearSettings.UUID = srv.RdsUuid;
                                }
                            }
                            else
                            {
                                CLogger.LOG_ERR(ModuleName, $"id:{sections[1]} not found");
                            }
                        }

                        // Fallback when the server fetch was skipped, failed or found no cached
                        // entry. srs stays null when the id has no cached entry.
                        if (null == srs)
                        {
                            var streamerInfo = VirtualStreamerCollection.GetStreamerInfo(sections[1], ClientData.TypeOfUniqueID.Device);
                            srs = streamerInfo.Count() > 0 ? streamerInfo.First() : null;
                        }

                        // Both the list record and the cached entry are required. If the id was
                        // not found in either place, none of the fields below are set.
                        if (null != srv && null != srs)
                        {
                            // database gear settings values
                            GearSettings.Favorite = srs.Favorite;
                            GearSettings.DeviceIcon = srs.DeviceIcon;

                            if (srs.IsOnline && (srs.LoggedOn != null))
                            {
                                if ((bool)srs.LoggedOn == false)
                                {
                                    GearSettings.LoggedInUser = Resources.IDS_SRVSET_OS_LOGON_NA;
                                }
                                else if ((bool)srs.LoggedOn == true)
                                {
                                    GearSettings.LoggedInUser = string.IsNullOrEmpty(srs.Domain) ? srs.User : (srs.Domain + "\\" + srs.User);
                                }
                            }
                            else
                            {
                                GearSettings.LoggedInUser = Resources.IDS_SRVSET_LOGGED_IN_USER_NA;
                            }

                            GearSettings.Group = srs.Category;
                            GearSettings.Note = srs.Note;
                            GearSettings.AccessPermission = srs.AccessPermission;

                            // The resolution is looked up by GearSettings.UUID, which for the Rds
                            // layout is the RdsUuid set earlier, not DevUUID.
                            EnumResolutions srsResolution = SessionData.Preference.LoadResolution(GearSettings.UUID);
                            GearSettings.SrsResolution = srsResolution;

                            GearSettings.SrsOsType = srs.OS;
                            GearSettings.CapabilityHexString = srs.CapabilityHexString;

                            bool default_enable = false;
                            // EnableQuic starts false and becomes the stored preference only in
                            // the supported branch below. Every other path leaves QUIC disabled.
                            GearSettings.EnableQuic = false;
                            var sessionData = SessionData;
                            GearSettings.IsShowQuic = SessionData.TeamFeaturesInfo.IsSupportQUIC(TeamTypeCode.Max, GearSettings.IsSos);
                            default_enable = SessionData.IsEnableQuic(GearSettings.UUID, false);
                            // The DPI scale is read per login account and device UUID. Any result
                            // other than SUCCESS falls back to 100. On success the stored object
                            // is cast straight to int.
                            if (sessionData.Preference.GetOption(PreferenceOptionId.DpiScale, sessionData.BaseSetting.LoginInformation.Account, GearSettings.UUID, out object result) == (int)SessionPreference.Result.SUCCESS) {
                                GearSettings.DpiScale = (int)result;
                            } else {
                                GearSettings.DpiScale = 100;
                            }
                            // Three outcomes: QUIC hidden gives unsupported with no compatibility
                            // notice. Shown with capability bit 94 on gives supported, and the
                            // stored setting is applied. Shown with the bit off gives unsupported
                            // with the compatibility notice visible.
                            if (!GearSettings.IsShowQuic)
                            {
                                GearSettings.IsSupportQuic = false;
                                GearSettings.IsShowQuicCompatibility = false;
                            }
                            else
                            {
                                if (srs.CapabilityFlags.IsFlagOn(94))
                                {
                                    GearSettings.IsSupportQuic = true;
                                    GearSettings.IsShowQuicCompatibility = false;
                                    GearSettings.EnableQuic = default_enable;
                                }
                                else
                                {
                                    GearSettings.IsSupportQuic = false;
                                    GearSettings.IsShowQuicCompatibility = true;
                                }
                            }

                            // The legacy-mode preference is read only when the legacy option is
                            // shown. Otherwise it is forced off.
                            if (GearSettings.IsShowLegacy && sessionData != null)
                            {
                                GearSettings.EnableLagacyMode = sessionData.IsEnablePerformanceLegacyMode(GearSettings.UUID);
                            }
                            else
                            {
                                GearSettings.EnableLagacyMode = false;
                            }

                            GearSettings.IsSupportGroupAssign = IsSupportGroupAssign();

                            // The menus are built after every field above is set, and the share
                            // and connect menus receive this tab and the cached entry.
                            GearSettings.ReinitOptions();
                            GearSettings.InitShareOptions(this, srs);
                            GearSettings.InitConnectMenu(this, srs);
                            GearSettings.InitRebootMenu();
                            GearSettings.InitMoreMenu();
                        }

                        // This runs whether or not the device was found. After a 100 ms delay it
                        // raises the binding event, applies the chosen layout and then clears the
                        // loading state.
                        await Task.Delay(100);
                        OnBindingGearSettings?.Invoke();
                        GearSettings.OnSetMode?.Invoke(GearSettings.Layout);
                        GearSettings.OnShowLoading?.Invoke(false);
                    });
            }
        }

        /// <summary>
        /// Expects "X``column``direction". The column must parse to an int from 0 up to the number
        /// of SortingColumnIndex names, otherwise an error is logged and nothing changes. The
        /// direction is cast to ListSortDirection, where 0 is Ascending and 1 is Descending. When
        /// the direction is missing or unparsable, the stored direction for that key is reused.
        /// </summary>
        private async Task HandleSorting(string cmd)
        {
            string[] sections = cmd.Split(new string[] { "``" }, StringSplitOptions.None);
            if (sections.Length <= 1)
            {
                CLogger.LOG_ERR(ModuleName, $" invalid parameter({cmd})");
                return;
            }

            int colIndex;
            if (Int32.TryParse(sections[1], out colIndex) && colIndex >= 0 && colIndex < Enum.GetNames(typeof(SortingColumnIndex)).Length)
            {
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, $" invalid column index({cmd})");
                return;
            }

            var sortDirection = ListSortDirection.Ascending;
            bool isDefaultSortDirection = false;
            int direction = 0;
            if (sections.Length > 2 && Int32.TryParse(sections[2], out direction))
            {
                sortDirection = (ListSortDirection)direction;
            }
            else
            {
                isDefaultSortDirection = true;
            }

            if (colIndex >= 0 && colIndex < _sortingPropertyNames.Length)
            {
                // Column to key mapping: GroupTree uses Group, Name, DisplayName and LastVisitAt
                // use Column1, and every other column uses Column2. For example, column Name with
                // direction 1 stores a descending Column1 entry.
                SortingKey key = colIndex == (int)SortingColumnIndex.GroupTree ? SortingKey.Group : SortingKey.Column2;

                if (colIndex == (int)SortingColumnIndex.Name ||
                    colIndex == (int)SortingColumnIndex.DisplayName ||
                    colIndex == (int)SortingColumnIndex.LastVisitAt)
                {
                    key = SortingKey.Column1;
                }

                // SortDescription is a struct, so the removed copy is edited and then written back
                // under the same key. Editing it while it stays in the dictionary would not change
                // the stored value.
                if (_sortDescriptions.TryRemove(key, out SortDescription saveSortDescription))
                {
                    if (isDefaultSortDirection)
                    {
                        sortDirection = saveSortDescription.Direction;
                    }
                    else
                    {
                        saveSortDescription.Direction = sortDirection;
                    }

                    if (colIndex < _sortingPropertyNames.Length)
                    {
                        saveSortDescription.PropertyName = _sortingPropertyNames[colIndex];
                    }

                    _sortDescriptions[key] = saveSortDescription;
                }
                else
                {
                    _sortDescriptions.AddOrUpdate(key, new SortDescription(_sortingPropertyNames[colIndex], sortDirection));
                }

                // drop the column1 sort description when sorting by another column
                if (key == SortingKey.Column2)
                {
                    _sortDescriptions.TryRemove(SortingKey.Column1, out SortDescription saveSortDescription2);
                }
            }

            // These two entries are re-added on every sort, so the custom-group (descending) and
            // internal-user (ascending) keys are present after any column change.
            _sortDescriptions.AddOrUpdate(SortingKey.CustomGroup, new SortDescription(_sortingPropertyNames[(int)SortingColumnIndex.IsCustomGroup], ListSortDirection.Descending));
            _sortDescriptions.AddOrUpdate(SortingKey.Internal, new SortDescription(_sortingPropertyNames[(int)SortingColumnIndex.IsInternalUser], ListSortDirection.Ascending));

            // The source is re-attached before the menu, preference and header icon are updated,
            // so all three reflect the sort order just applied.
            await AttachSourceAsync();

            {  // update radio checked of sorting menu items and header sort icons
                SetSortingMenu((SortingColumnIndex)colIndex, sortDirection);
                SaveSortingRule2Preference();
                OnUpdateHeaderSortIcon?.Invoke((SortingColumnIndex)colIndex, sortDirection);
            }
        }

        /// <summary>
        /// Only the exact string "ColumnDescending" selects descending; any other command means
        /// ascending. The Column1 entry is changed if present, otherwise Column2. When neither
        /// exists, a Column2 entry is created for the property at index 0.
        /// </summary>
        private void HandleColumnSortingDirection(string cmd)
        {
            var sortDirection = cmd == "ColumnDescending" ? ListSortDirection.Descending : ListSortDirection.Ascending;
            var sortColumn = SortingColumnIndex.Name;

            if (_sortDescriptions.ContainsKey(SortingKey.Column1) && _sortDescriptions.TryRemove(SortingKey.Column1, out SortDescription saveSortDescription))
            {
                // refresh sort descriptions. the key is sure to exist, remove and add it
                saveSortDescription.Direction = sortDirection;
                // The stored property name is mapped back to its column index for the menu and
                // header icon. For example, a Column2 entry sorting by the OS property resolves to
                // SortingColumnIndex.OS. If no name matches, the column stays Name.
                for (int i = 0; i < _sortingPropertyNames.Length; ++i)
                {
                    if (_sortingPropertyNames[i] == saveSortDescription.PropertyName)
                    {
                        if (!Enum.IsDefined(typeof(SortingColumnIndex), i))
                        {
                            // property name not found
                            break;
                        }

                        sortColumn = (SortingColumnIndex)i;
                        break;
                    }
                }

                _sortDescriptions[SortingKey.Column1] = saveSortDescription;
            }
            else if (_sortDescriptions.ContainsKey(SortingKey.Column2) && _sortDescriptions.TryRemove(SortingKey.Column2, out SortDescription saveSortDescription2))
            {
                // refresh sort descriptions. the key is sure to exist, remove and add it
                saveSortDescription2.Direction = sortDirection;
                for (int i = 0; i < _sortingPropertyNames.Length; ++i)
                {
                    if (_sortingPropertyNames[i] == saveSortDescription2.PropertyName)
                    {
                        if (!Enum.IsDefined(typeof(SortingColumnIndex), i))
                        {
                            // property name not found
                            break;
                        }

                        sortColumn = (SortingColumnIndex)i;
                        break;
                    }
                }

                _sortDescriptions[SortingKey.Column2] = saveSortDescription2;
            }
            else
            {
                _sortDescriptions.AddOrUpdate(SortingKey.Column2, new SortDescription(_sortingPropertyNames[0], sortDirection));
            }

            // Re-attaches the source synchronously here, before the menu, saved preference and
            // header icon are refreshed.
            AttachSource();

            {  // update radio checked of sorting menu items and header sort icons
                SetSortingMenu(sortColumn, sortDirection);
                SaveSortingRule2Preference();
                OnUpdateHeaderSortIcon?.Invoke(sortColumn, sortDirection);
            }
        }

        /// <summary>
        /// Expects "X``groupId``expanded". A group id that is not an unsigned integer is saved
        /// under "0". A missing or unparsable expanded flag counts as expanded. For example,
        /// "X``12``0" saves group "12" as collapsed (0).
        /// </summary>
        private async Task HandleSaveGroupState(string cmd)
        {
            string[] sections = cmd.Split(new string[] { "``" }, StringSplitOptions.None);
            if (sections.Length <= 1)
            {
                CLogger.LOG_ERR(ModuleName, $" invalid parameter({cmd})");
                return;
            }

            var customGroupFlag = string.Empty;
            if (ulong.TryParse(sections[1], out ulong customGroupId))
            {
                customGroupFlag = sections[1];
            }
            else
            {
                customGroupFlag = "0";
            }

            var state = true;
            if (sections.Length > 2 && Int32.TryParse(sections[2], out int expanded))
            {
                state = expanded > 0;
            }

            // Nothing is saved when SessionData is null. The option is stored with an empty first
            // key and the group flag as the second key.
            SessionData?.Preference.SaveOption(PreferenceOptionId.GroupExpand, "", customGroupFlag, state == true ? 1 : 0);
        }

        /// <summary>
        /// Expects "X``hostId``show". A positive show flag opens the run-task panel, and anything
        /// else hides it.
        /// </summary>
        private async Task HandleShowRunTask(string cmd)
        {
            string[] sections = cmd.Split(new string[] { "``" }, StringSplitOptions.None);
            if (sections.Length <= 1)
            {
                CLogger.LOG_ERR(ModuleName, $" invalid parameter({cmd})");
                return;
            }

            var hostId = sections[1];

            var show = false;
            if (sections.Length > 2 && Int32.TryParse(sections[2], out int block_sc))
            {
                show = block_sc > 0;
            }

            // A recorded mouse-left streamer id takes precedence over the id in the command, and
            // the swap is logged.
            if (!string.IsNullOrEmpty(StreamerDetails.LastStreamerIdThatMouseLeft))
            {
                CLogger.LOG_INFO(ModuleName, $" replace srs:{hostId}->{StreamerDetails.LastStreamerIdThatMouseLeft}");
                hostId = StreamerDetails.LastStreamerIdThatMouseLeft;
            }

            if (show)
            {
                var isRunning = false;
                if (this is ITabContentTask dashboardSessionTask && dashboardSessionTask.BackgroundTask is DashboardTask dashboardTask)
                {
                    // If the dashboard reports a matching WebView session for this host, a message
                    // box is shown and the panel is not opened.
                    if (dashboardTask.ClientDataObj?.CheckIfSessionExists(hostId, SessionTypeDefs.WebView, 0, "", 4, out int startTime) ?? false)
                    {
                        isRunning = true;
                        dashboardTask.ShowModalMessageBox(Resources.IDS_RUN_TASK_CANNOT_RUN, Resources.IDS_RUN_TASK_OUT_OF_RANGE, ModalMsgBoxType.Common);
                    }
                }
                if (!isRunning)
                {
                    // Uses First on the lookup, so the host id must resolve to at least one cached
                    // streamer entry here.
                    var streamerInfo = VirtualStreamerCollection.GetStreamerInfo(hostId, ClientData.TypeOfUniqueID.Device);
                    await ShowRunTask(streamerInfo.First());
                }
            }
            else
            {
                HideRunTask();
            }
        }

        #endregion

        #region Preparation of GearSettingsView

        /// <summary>
        /// Builds the idle-time text from the server's idle time in seconds. If capability bit 28
        /// is off, the update-streamer text is returned. If the server is offline or its status is
        /// unknown, the not-available text is returned.
        /// </summary>
        private string GetUserActivityString(ComputerListData.SRServer srv, ApiResultServer apiResultServer)
        {
            if (false == new ThreadSafeBitFlags(srv?.CapabilityHex ?? "").IsFlagOn(28))
            {
                return Resources.IDS_SRVSET_USER_ACTIVITY_UPDATESTREAMER;
            }

            if (!(apiResultServer?.Data?.ServerInfo?.Online ?? false))
            {
                return Resources.IDS_SRVSET_USER_ACTIVITY_NA;
            }

            var idleTime = apiResultServer?.Data?.ServerInfo?.IdleTime ?? 0;
            var activity = string.Empty;
            // Thresholds use truncating integer division: below 300 s reads as active now, 750 s
            // as 12 minutes, 7300 s as 2 hours, and 200000 s as 2 days.
            if (idleTime < 5 * 60) // under 5 min is active
            {
                activity = Resources.IDS_SRVSET_USER_ACTIVITY_ACTIVENOW;
            }
            else if (idleTime >= 5 * 60 && idleTime < 60 * 60) // min
            {
                activity = string.Format(Resources.IDS_SRVSET_USER_ACTIVITY_FOR_N_MIN, idleTime / 60);
            }
            else if (idleTime >= 60 * 60 && idleTime < 24 * 60 * 60) // hour
            {
                activity = string.Format(Resources.IDS_SRVSET_USER_ACTIVITY_FOR_N_HOUR, idleTime / 60 / 60);
            }
            else if (idleTime >= 24 * 60 * 60) // day
            {
                activity = string.Format(Resources.IDS_SRVSET_USER_ACTIVITY_FOR_N_DAY, idleTime / 24 / 60 / 60);
            }

            return activity;
        }

        /// <summary>
        /// Returns one line per last-session entry that has a ConnectedAt time, joined by newlines.
        /// Each line is the type's "last session" format filled with the time and the duration,
        /// followed by the connecting user in parentheses. A null reply gives an empty string.
        /// </summary>
        private string GetLastSessionDescription(ApiResultServer apiResultServer)
        {
            if (null == apiResultServer)
                return string.Empty;

            string result = string.Empty;

            if (apiResultServer.Data?.ServerInfo?.LastSessions != null)
            {
                foreach (var element in apiResultServer.Data.ServerInfo.LastSessions)
                {
                    if (element.Value.ConnectedAt != null)
                    {
                        if (!string.IsNullOrEmpty(result))
                        {
                            result += "\n";
                        }

                        // Splits the duration in seconds into hours, minutes and seconds. For
                        // example, 3725 gives 1, 2 and 5.
                        var duration = string.Format("{0,02}:{1,02}:{2,02}", (element.Value.Duration / 3600), (element.Value.Duration % 3600) / 60, (element.Value.Duration % 60));
                        result += string.Format("{0} ({1})", string.Format(GetMultiSessionFormatString(element.Key, true), ((DateTime)element.Value.ConnectedAt).ToString("yyyy-MM-dd HH:mm:ss"), duration), element.Value.ConnectedBy);
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Returns an empty string for a null reply.
        /// </summary>
        private string GetStatusDescription(ApiResultServer apiResultServer)
        {
            // status:
            // active: remote, file, chat list. more than 1 active session, add "active sessions ($)" format
            // inactive: online since yyyy-MM-dd HH:mm:ss
            //         : offline -- last online at yyyy-MM-dd HH:mm:ss
            if (null == apiResultServer)
                return string.Empty;

            string result = string.Empty;
            int totalSessions = 0;

            // get current sessions
            if (apiResultServer.Data?.ServerInfo?.CurrentSessions != null)
            {
                // Writes one line per current session across all session types, using each type's
                // status format with the connect time and connecting user.
                foreach (var element in apiResultServer.Data.ServerInfo.CurrentSessions)
                {
                    string totalFormat = GetMultiSessionFormatString(element.Key);
                    foreach (var element2 in element.Value)
                    {
                        if (!string.IsNullOrEmpty(result))
                        {
                            result += "\n";
                        }

                        result += string.Format(totalFormat, element2.ConnectedAt, element2.ConnectedBy);
                        totalSessions++;
                    }
                }

                // "\\r" here is the two characters backslash and r, and every occurrence is
                // removed from the joined text.
                result = result.Replace("\\r", "");

                // A summary line with the session count is appended only for two or more sessions.
                // For example, one remote and one file session give two lines plus a count of 2.
                if (totalSessions >= 2)
                {
                    result += "\n" + string.Format(Resources.IDS_SRVSET_STATUS_ACTIVE_SESSIONS, totalSessions);
                }
            }

            // With no current sessions, the text shows "online since" with OnlineSince for an
            // online server, or the last activity time for an offline one.
            if (string.IsNullOrEmpty(result))
            {
                if (apiResultServer.Data?.ServerInfo?.Online ?? false)
                {
                    result = string.Format(Resources.IDS_SRVSET_STATUS_ONLINE_SINCE, apiResultServer.Data?.ServerInfo?.OnlineSince?.ToString("yyyy-MM-dd HH:mm:ss"));
                }
                else
                {
                    result = string.Format(Resources.IDS_SRVSET_STATUS_OFFLINE, apiResultServer.Data?.ServerInfo?.LastActivityAt?.ToString("yyyy-MM-dd HH:mm:ss"));
                }
            }

            return result;
        }

        /// <summary>
        /// Picks the resource format for a session type. getLast selects the last-session wording
        /// instead of the current-status wording. SFTP ignores getLast, and any type not listed
        /// returns an empty string.
        /// </summary>
        public string GetMultiSessionFormatString(ApiResultServer.SessionType type, bool getLast = false)
        {
            var totalFormat = string.Empty;

            switch (type)
            {
                case ApiResultServer.SessionType.Remote:
                    totalFormat = getLast ? Resources.IDS_SRVSET_LAST_REMOTE_SESSION : Resources.IDS_SRVSET_STATUS_REMOTE_SESSIONS;
                    break;
                case ApiResultServer.SessionType.File:
                    totalFormat = getLast ? Resources.IDS_SRVSET_LAST_FILE_SESSION : Resources.IDS_SRVSET_STATUS_FILE_SESSIONS;
                    break;
                case ApiResultServer.SessionType.Chat:
                    totalFormat = getLast ? Resources.IDS_SRVSET_LAST_CHAT_SESSION : Resources.IDS_SRVSET_STATUS_CHAT_SESSIONS;
                    break;
                case ApiResultServer.SessionType.Cmpt:
                    totalFormat = getLast ? Resources.IDS_SRVSET_LAST_CMPT_SESSION : Resources.IDS_SRVSET_STATUS_CMPT_SESSIONS;
                    break;
                case ApiResultServer.SessionType.Diagnosis:
                    totalFormat = getLast ? Resources.IDS_SRVSET_LAST_DIAGNOSIS_SESSION : Resources.IDS_SRVSET_STATUS_DIAGNOSIS_SESSIONS;
                    break;
                case ApiResultServer.SessionType.PremiumTool:
                    totalFormat = getLast ? Resources.IDS_SRVSET_LAST_PREMIUM_TOOL_SESSION : Resources.IDS_SRVSET_STATUS_PREMIUM_TOOL_SESSIONS;
                    break;
                case ApiResultServer.SessionType.Ssh:
                    totalFormat = getLast ? Resources.IDS_SRVSET_LAST_SSH_SESSION : Resources.IDS_SRVSET_STATUS_SSH_SESSIONS;
                    break;
                case ApiResultServer.SessionType.SFTP:
                    totalFormat = Resources.IDS_SRVSET_STATUS_SFTP_SESSIONS;
                    break;
                default:
                    break;
            }

            return totalFormat;
        }

        #endregion

        #region FILTER

        /// <summary>
        /// Every registered filter is evaluated, because &amp;= on bools does not short-circuit,
        /// and the results are ANDed. With no filters registered, the result is true before the
        /// group check.
        /// </summary>
        private bool RootFilter(object o)
        {
            var result = true;
            foreach (var filter in _filters)
            {
                result &= filter.Value(o);
            }

            // HideFromGroup is set from the registered filters alone, before GroupFilter runs. A
            // row hidden only because its group is collapsed therefore keeps HideFromGroup false.
            // Group rows are not flagged.
            if (!(o is StreamerGroup))
            {
                var model = o as StreamerDetails;
                if (model != null)
                {
                    model.HideFromGroup = result ? false : true;
                }
            }

            if (result)
            {
                result = GroupFilter(o);
            }

            return result;
        }

        /// <summary>
        /// Group rows always pass. Detail rows get the current SearchText copied onto them. Any
        /// other object fails.
        /// </summary>
        private bool FieldFilter(object o)
        {
            var result = false;

            if (o is StreamerGroup)
            {
                result = true;
            }
            else
            {
                var model = o as StreamerDetails;
                if (model != null)
                {
                    model.SearchText = SearchText;

                    var count = 0;
                    foreach (var filter in _fieldFilterCondition)
                    {
                        if (string.IsNullOrEmpty(filter))
                        {
                            count++;
                        }
                    }

                    // When every condition is empty, the row passes. Otherwise the row passes if
                    // any non-empty condition is found, case-insensitively, in its field: 0 group
                    // key, 1 and 2 name, 3 display name, 4 note, 5 WAN or LAN address, 6 version.
                    // For example, condition 5 set to "192.168" matches either address. Indices up
                    // to 6 are read, so the array needs at least seven entries.
                    if (count == _fieldFilterCondition.Length)
                    {
                        result = true;
                    }
                    else if ((!string.IsNullOrEmpty(_fieldFilterCondition[0]) && model.GroupKeyName.ToLower().Contains(_fieldFilterCondition[0].ToLower()))
                         || (!string.IsNullOrEmpty(_fieldFilterCondition[1]) && model.Name.ToLower().Contains(_fieldFilterCondition[1].ToLower()))
                         || (!string.IsNullOrEmpty(_fieldFilterCondition[2]) && model.Name.ToLower().Contains(_fieldFilterCondition[2].ToLower()))
                         || (!string.IsNullOrEmpty(_fieldFilterCondition[3]) && model.DisplayName.ToLower().Contains(_fieldFilterCondition[3].ToLower()))
                         || (!string.IsNullOrEmpty(_fieldFilterCondition[4]) && model.Note.ToLower().Contains(_fieldFilterCondition[4].ToLower()))
                         || (!string.IsNullOrEmpty(_fieldFilterCondition[5]) && (model.WANIPAddress.ToLower().Contains(_fieldFilterCondition[5].ToLower()) || model.LANIPAddress.ToLower().Contains(_fieldFilterCondition[5].ToLower())))
                         || (!string.IsNullOrEmpty(_fieldFilterCondition[6]) && model.SrsVersion.ToLower().Contains(_fieldFilterCondition[6].ToLower())))
                    {
                        result = true;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Group rows are hidden when grouping is off. With grouping on, they are shown, except
        /// during a search, when only groups with items remain. A detail row is shown only if its
        /// group key is in the expand-state table: always when grouping is off, otherwise according
        /// to the group's stored expand state. A null ViewSettings does not equal false, so it
        /// behaves like grouping on.
        /// </summary>
        private bool GroupFilter(object o)
        {
            var result = false;

            if (ViewSettings?.GroupView == false && o is StreamerGroup)
            {
                result = false;
            }
            else
            {
                if (o is StreamerGroup streamerGroup)
                {
                    result = true;
                    if (!IsSearchTextEmpty)
                    {
                        result = streamerGroup.ItemCount > 0;
                    }
                }
                else
                {
                    if (o is StreamerDetails streamerDetails && StreamerDetails.StreamerGroupExpandState.ContainsKey(streamerDetails.GroupKeyName))
                    {
                        var state = StreamerDetails.StreamerGroupExpandState[streamerDetails.GroupKeyName].Item2;

                        if (ViewSettings?.GroupView == false)
                        {
                            result = true;
                        }
                        else
                        {
                            result = state;
                        }
                    }
                }
            }

            return result;
        }

        #endregion

        #region Miscellaneous

        /// <summary>
        /// Runs only once per instance because of the SortingRuleLoaded flag. Without a
        /// SessionDataModel, the defaults apply: group ascending only.
        /// </summary>
        public void LoadSortingRule()
        {
            if (SortingRuleLoaded)
            {
                return;
            }

            SortingRuleLoaded = true;

            // Slot 0 is the group sort, slot 1 the Column1 sort (name, display name or last
            // visit), and slot 2 the Column2 sort (any other column). Slot 0 of sortingColumns is
            // not read later.
            bool[] hasSortingRule = new bool[] { true, false, false };
            SortingColumnIndex[] sortingColumns = new SortingColumnIndex[] { SortingColumnIndex.GroupTree, SortingColumnIndex.OS, SortingColumnIndex.Name };
            ListSortDirection[] sortingDirections = new ListSortDirection[2] { ListSortDirection.Ascending, ListSortDirection.Ascending };
            if (this?.SessionData is SessionDataModel sessionData)
            {
                var sortingColumnTypes = sessionData.Preference.SortServerType;
                foreach (SortingColumnIndex sortingColumnType in Enum.GetValues(typeof(SortingColumnIndex)))
                {
                    // SortServerType is a bit mask in which bit n marks SortingColumnIndex n. For
                    // example, the bits for GroupTree and Name give a group sort plus a Column1
                    // sort on Name. When several bits fall in the same slot, the later enum value
                    // overwrites the earlier one.
                    if ((sortingColumnTypes & (1 << (int)sortingColumnType)) != 0)
                    {
                        switch (sortingColumnType)
                        {
                            case SortingColumnIndex.GroupTree:
                                hasSortingRule[0] = true;
                                break;

                            case SortingColumnIndex.Name:
                            case SortingColumnIndex.DisplayName:
                            case SortingColumnIndex.LastVisitAt:
                                hasSortingRule[1] = true;
                                sortingColumns[1] = sortingColumnType;
                                break;

                            default:
                                hasSortingRule[2] = true;
                                sortingColumns[2] = sortingColumnType;
                                break;
                        }
                    }
                }

                // Only two directions are stored. The group direction applies to slot 0, and the
                // server direction is shared by Column1 and Column2.
                sortingDirections[0] = sessionData.Preference.SortGroupAscending == true ? ListSortDirection.Ascending : ListSortDirection.Descending;
                sortingDirections[1] = sessionData.Preference.SortServerAscending == true ? ListSortDirection.Ascending : ListSortDirection.Descending;
            }

            // Add or update each sorting description
            SortDescriptions.Clear();
            _sortDescriptions.AddOrUpdate(SortingKey.CustomGroup, new SortDescription(_sortingPropertyNames[(int)SortingColumnIndex.IsCustomGroup], ListSortDirection.Descending));

            if (hasSortingRule[0])
            {
                SortDescriptions.AddOrUpdate(SortingKey.Group, new SortDescription(_sortingPropertyNames[(int)SortingColumnIndex.GroupTree], sortingDirections[0]));
                SetSortingMenu(SortingColumnIndex.GroupTree, sortingDirections[0]);
            }

            SortDescriptions.AddOrUpdate(SortingKey.Internal, new SortDescription(_sortingPropertyNames[(int)SortingColumnIndex.IsInternalUser], ListSortDirection.Ascending));

            if (hasSortingRule[1])
            {
                SortDescriptions.AddOrUpdate(SortingKey.Column1, new SortDescription(_sortingPropertyNames[(int)sortingColumns[1]], sortingDirections[1]));
                SetSortingMenu(sortingColumns[1], sortingDirections[1]);

                // update header icons
                AsyncHelper.RunInUIThread(() => { OnUpdateHeaderSortIcon?.Invoke(sortingColumns[1], sortingDirections[1]); });
            }

            if (hasSortingRule[2])
            {
                // Column2 uses the server direction too. It sets the sorting menu only when there
                // is no Column1 rule, but its header-icon update is still queued to the UI thread.
                SortDescriptions.AddOrUpdate(SortingKey.Column2, new SortDescription(_sortingPropertyNames[(int)sortingColumns[2]], sortingDirections[1]));

                if (!hasSortingRule[1])
                {
                    SetSortingMenu(sortingColumns[2], sortingDirections[1]);
                }

                AsyncHelper.RunInUIThread(() => { OnUpdateHeaderSortIcon?.Invoke(sortingColumns[2], sortingDirections[1]); });
            }
        }

        #endregion
    }
}
