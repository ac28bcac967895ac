/*
 * Holds the signed-in client's in-memory state: the computer list, tag and schedule groups, open
 * sessions, favorites and saved accounts. It also defines two small value types, one for session
 * layout and one for edge panning. Server lookups go through GetStreamerInfo, which reads
 * ComputerListData under _lockServers; ResetComputerList takes the same lock before disposing that
 * list, so a lookup never works on a list being torn down. Group ids are 64-bit: a schedule group
 * packs the schedule id in the upper 32 bits and the time slot id in the lower 32, while a tag
 * group uses only the lower bits. Saved accounts are read from the current user's registry and
 * kept as copies in MyAccounts.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Windows;
using solmetix.Common;
using static solmetix.Common.ToolSession.APIDataComputerList;
using static solmetix.Common.ToolSession.APIDataVerify;
using static solmetix.Common.ToolSession.ApiDataXAuth;
using solmetix.definitions;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Notifications;
using solmetix.Utilities;
using static solmetix.Common.ToolSession.APIDataComputerList.ComputerListData;

namespace solmetix.ViewModel
{
    /// <summary>
    /// Plain value type carrying two rectangles, flag bits and a zoom scale; because it is a
    /// struct, assigning it copies all four fields.
    /// </summary>
    public struct SessionDimension
    {
        public Rect UIPos;
        public Rect MtrPos;
        public uint Flags;
        public uint ZoomScale;

        public SessionDimension(Rect uipos, Rect mtrPos, uint flags, uint scale)
        {
            UIPos = uipos;
            MtrPos = mtrPos;
            Flags = flags;
            ZoomScale = scale;
        }
        /// <summary>
        /// Restores an empty state, but ZoomScale goes to 100 rather than the 0 a default struct
        /// holds, so a reset value is not equal to default(SessionDimension).
        /// </summary>
        public void Reset()
        {
            UIPos = new Rect();
            MtrPos = new Rect();
            Flags = 0;
            ZoomScale = 100;

        }
    }

    /// <summary>
    /// Holds three edge-panning tuning values; each constructor argument falls back to the matching
    /// constant, and the private setters keep the values fixed after construction.
    /// </summary>
    public class EdgePanning
    {
        public const uint BOUNDARY = 15;
        public const uint VELOCITY_TIMESPAN = 20;
        public const uint VELOCITY_DELTA = 8;

        public uint Boundary { get; private set; }
        public uint VelocityTimespan { get; private set; }
        public uint VelocityDelta { get; private set; }

        public EdgePanning(uint boundary = BOUNDARY, uint velocityTimespan = VELOCITY_TIMESPAN,
            uint velocityDelta = VELOCITY_DELTA)
        {
            Boundary = boundary;
            VelocityTimespan = velocityTimespan;
            VelocityDelta = velocityDelta;
        }
    }

    public class ClientData : ILogSource
    {
        public string ModuleName => "ClientData";

        /// <summary>
        /// Bit flags naming which id spaces GetStreamerInfo searches; NotSpecified is all four bits
        /// set (1|2|4|8 = 0xf), and GetStreamerInfo ends its walk over the enum when it reaches
        /// that value.
        /// </summary>
        [Flags]
        public enum TypeOfUniqueID: int
        {
            Device = 1,
            Rds = 2,
            Schedule = 4,
            Tag = 8,
            NotSpecified = 0xf,
        }

        private uint MonitorCount;

        /// <summary>
        /// Guards every read and the disposal of ComputerListData in this class; the dictionaries
        /// below rely on their own thread-safe type instead.
        /// </summary>
        private readonly object _lockServers = new object();

        public ThreadSafeDictionary<int, ComputerListData.Tag> TagList { get; set; } 
            = new ThreadSafeDictionary<int, ComputerListData.Tag>();

        public ThreadSafeDictionary<ulong, ComputerListData.Schedule> ScheduleList { get; set; } 
            = new ThreadSafeDictionary<ulong, Schedule>();

        public ThreadSafeDictionary<long, string> ConnectionPoolLastAccess { get; set; } 
            = new ThreadSafeDictionary<long, string>();

        /// <summary>
        /// Open sessions keyed by socket id; CheckIfSessionExists searches them by server key and
        /// status, and GetExistingSession reads them by key.
        /// </summary>
        public ThreadSafeDictionary<int, SessionStatusInfo> CurrentSessions { get; set; } 
            = new ThreadSafeDictionary<int, SessionStatusInfo>();

        /// <summary>
        /// Favorite state per server uuid: UpdateFavoriteSrs writes 1 for added servers and 0 for
        /// removed ones instead of deleting the entry.
        /// </summary>
        public ThreadSafeDictionary<string, int> FavoriteSrs { get; set; }
            = new ThreadSafeDictionary<string, int>();

        /// <summary>
        /// Saved logins keyed by account name, filled by LoadAccounts through AddOrUpdateAccount.
        /// </summary>
        public ThreadSafeDictionary<string, ClientBaseSetting.LoginInfo> MyAccounts { get; set; }
            = new ThreadSafeDictionary<string, ClientBaseSetting.LoginInfo>();

        public NotificationManager NtfManager { get; set; } = new NotificationManager();

        public ClientData()
        {
        }

        #region Properties

        public VerifyData VerifyData { get; set; }

        public XAuthData XAuthData { get; set; }

        public bool SSOInProgress { get; set; }

        public SessionPreference Preference { get; set; }

        public ComputerListData ComputerListData { get; set; }

        public ComputerListData.OOBE Oobe { get; set; }

        public Cloud.ApiResultCheckForUpdate.ApiResultCheck4UpdateData Check4UpdateData { get; set; }

        public int SessionCount { get; set; }

        public LogoutReason ReasonForLogout { get; set; }

        public bool V3LocalServerStarted { get; set; }
        #endregion

        public void Init(string spid)
        {
        }


        /// <summary>
        /// Disposes and drops the computer list under _lockServers, so no concurrent
        /// GetStreamerInfo call can use a disposed list; the tag and schedule lists are cleared
        /// afterwards, outside the lock, through their own thread-safe dictionaries.
        /// </summary>
        public void ResetComputerList()
        {
            lock (_lockServers)
            {
                if (ComputerListData != null)
                {
                    ComputerListData.Dispose();
                    ComputerListData = null;
                }
            }

            TagList.Clear();
            ScheduleList.Clear();
        }

        /// <summary>
        /// Ignores null, so a failed verify result leaves the previous VerifyData in place.
        /// </summary>
        public void UpdateUserData(VerifyData data)
        {
            if (data != null)
            {
                this.VerifyData = data;
            }
        }

        /// <summary>
        /// Builds the command-line arguments for launching a session to uuid and returns 0. It
        /// returns -2 when uuid is null or empty, or when uuid matches no known device and is
        /// shorter than 9 characters. An unknown uuid of 9 or more characters still succeeds: the
        /// uuid itself is used as the name, and no -dev argument is written because the device type
        /// comes only from a stored server.
        /// </summary>
        public int OutputCmdArgs(string uuid, SessionTypeDefs sessionType, out string cmdString)
        {
            int result = 0;
            cmdString = string.Empty;

            if (string.IsNullOrEmpty(uuid))
            {
                result = -2;
            }
            else
            {

                // Only the device id space is searched here, so an RDS uuid is not resolved to a
                // server.
                IEnumerable<SRServer> storedInfo = GetStreamerInfo(uuid, TypeOfUniqueID.Device);
                SRServer srs = null;

                if (storedInfo.Count() > 0)
                {
                    srs = storedInfo.First();
                }
                else
                {
                    if (uuid.Length < 9)
                    {
                        return -2;
                    }
                }

                // 연결모드
                SessionDefs sessionEnum;
                // Any session type not listed, like Remote itself, maps to SessionDefs.Remote.
                switch (sessionType)
                {
                    case SessionTypeDefs.File:
                        sessionEnum = SessionDefs.FileTransfer;
                        break;
                    case SessionTypeDefs.Chat:
                        sessionEnum = SessionDefs.Chat;
                        break;
                    case SessionTypeDefs.Ssh:
                        sessionEnum = SessionDefs.Ssh;
                        break;
                    case SessionTypeDefs.WebView:
                        sessionEnum = SessionDefs.WebView;
                        break;
                    case SessionTypeDefs.CmptV2PowerShellX64:
                        sessionEnum = SessionDefs.Cmpt;
                        break;
                    case SessionTypeDefs.Remote:
                            sessionEnum = SessionDefs.Remote;
                        break;
                    default:
                        sessionEnum = SessionDefs.Remote;
                        break;
                }

                // Each argument is appended with a leading space. For a known server named PC1 and
                // SessionTypeDefs.Chat the result reads -session=N -id=uuid -name="PC1" -dev=M,
                // where N and M are the numeric enum values.
                cmdString += string.Format(" -session={0}", ((uint)sessionEnum));
                cmdString += string.Format(" -id={0}", uuid);
                if (sessionType == SessionTypeDefs.WebView)
                {
                    // WebView launches get the " - System Tools" suffix on the displayed name.
                    cmdString += string.Format(" -name=\"{0} - System Tools\"", (srs == null) ? uuid : srs.Name);
                }
                else
                {
                    cmdString += string.Format(" -name=\"{0}\"", (srs == null) ? uuid : srs.Name);
                }

                if (srs != null)
                {
                    DEV_TYPE devEnum = DEV_TYPE.DEV_TYPE_UNKNOWN;

                    // SrsType 4 and 5 decide the device type before the OS value is looked at.
                    // Otherwise a null OS, or an OS value other than 1, 2, 3, 4 or 6, leaves
                    // DEV_TYPE_UNKNOWN.
                    if (srs.SrsType == 4)
                        devEnum = DEV_TYPE.DEV_TYPE_WINDOWS_RDP;
                    else if (srs.SrsType == 5)
                        devEnum = DEV_TYPE.DEV_TYPE_VNC;
                    else
                    {
                        if (srs.OS != null)
                        {
                            switch (srs.OS)
                            {
                                case 1:
                                    devEnum = DEV_TYPE.DEV_TYPE_IPHONE;
                                    break;
                                case 2:
                                    devEnum = DEV_TYPE.DEV_TYPE_ANDROID;
                                    break;
                                case 3:
                                    devEnum = DEV_TYPE.DEV_TYPE_WINDOWS;
                                    break;
                                case 4:
                                    devEnum = DEV_TYPE.DEV_TYPE_MAC;
                                    break;
                                case 6:
                                    devEnum = DEV_TYPE.DEV_TYPE_LINUX;
                                    break;
                            }
                        }
                    }

                    cmdString += string.Format(" -dev={0}", ((int)devEnum));
                }
            }
            return result;

        }

        /// <summary>
        /// Resolves a displayed group name to its 64-bit group id. Tags are tried first (id in the
        /// low bits), then schedule labels of the form "start-end | schedule | timeslot" packed by
        /// MakeScheduleGroupId, then "Default" in any letter case as 0. An unmatched name returns
        /// ulong.MaxValue; a null name passes the first two lookups and then throws at name.Equals.
        /// </summary>
        public ulong GetGroupId(string name)
        {
            int id;

            if (TagList.TryGetKey(o => o.Name == name, out id))
            {
                return (ulong)id;
            }

            Schedule sch;
            if(GetScheduleByGroupName(name, out sch))
            {
                return MakeScheduleGroupId(sch.Id.GetValueOrDefault(), sch.TimeSlotId.GetValueOrDefault());
            }

            if(name.Equals("Default", StringComparison.InvariantCultureIgnoreCase))
            {
                return 0;
            }

            return ulong.MaxValue;
        }

        /// <summary>
        /// True only when the tag exists and its ConnectionPool value is exactly 1; a missing tag
        /// or a null value gives false.
        /// </summary>
        public bool IsValidConnectionPool(int groupId)
        {
            bool isValid = false;

            ComputerListData.Tag tag;
            if(TagList.TryGetValue(groupId, out tag))
            {
                if (tag.ConnectionPool != null && tag.ConnectionPool == 1)
                    isValid = true;
            }

            return isValid;
        }

        /// <summary>
        /// Looks for a live session, meaning any status other than Reject or Closed, on srsUuid or
        /// on any server of the given schedule, connection-pool tag or RDS host, and returns its
        /// socket id. When a group or RDS host widens the search, any session type counts; for a
        /// lone server only sessions of sessionType match.
        /// </summary>
        public bool CheckIfSessionExists(string srsUuid, SessionTypeDefs sessionType, UInt64 groupId, string rdsUuid, int extInfo, out int socketId)
        {
            bool isExisting = false;
            socketId = -1;

            List<string> serverUids = new List<string>();
            bool skipSessionType = false;

            if (!string.IsNullOrEmpty(srsUuid))
                serverUids.Add(srsUuid);

            // groupId splits the way MakeScheduleGroupId packs it. For (5 << 32) | 3 the schedule
            // id is 5 and the low value 3 is read as a tag id, but a non-zero schedule id means
            // the tag branch is never tried.
            var scheduleId = (int)((groupId >> 32) & 0xffffffff);
            var tagId = (int)(groupId & 0xffffffff);

            if (scheduleId != 0)
            {
                var servers = GetStreamerInfo(scheduleId, TypeOfUniqueID.Schedule);
                foreach (var si in servers)
                {
                    serverUids.Add(si.DevUUID);
                }
                skipSessionType = true;
            }
            else if (IsValidConnectionPool(tagId))
            {
                var servers = GetStreamerInfo(tagId, TypeOfUniqueID.Tag);
                foreach (var si in servers)
                {
                    serverUids.Add(si.DevUUID);
                }
                skipSessionType = true;
            }

            // RDS servers are added on top of any schedule or tag servers, so one call can search
            // all three sources.
            if(!string.IsNullOrEmpty(rdsUuid))
            {
                var servers = GetStreamerInfo(rdsUuid, TypeOfUniqueID.Rds);
                foreach (var si in servers)
                {
                    serverUids.Add(si.DevUUID);
                }
                skipSessionType = true;
            }

            // The break statements only leave the inner loop, so when several uuids have a
            // matching session, socketId ends up holding the one from the last uuid that matched.
            foreach (string uuid in serverUids)
            {
                var sessions = CurrentSessions.TryFindPairs(o => {
                    bool result = false;
                    if (o.ServerKey == uuid && o.Status != SessionStatus.Reject && o.Status != SessionStatus.Closed)
                    {
                        if (skipSessionType)
                        {
                            result = true;
                        }
                        else if (o.SessionType == sessionType)
                        {
                            result = true;
                        }
                    }
                    return result;
                });

                if (sessions.Count > 0)
                {
                    int wvCount = 0;
                    foreach (var session in sessions)
                    {
                        // WebView sessions are split by the TEXT_CHAT_UI option: a chat-UI request
                        // only matches chat-UI WebViews, and any other request only matches
                        // WebViews without that option.
                        if (session.Value.SessionType == SessionTypeDefs.WebView)
                        {
                            if (extInfo == (uint)RemoteSessionLaunchOption.TEXT_CHAT_UI)
                            {
                                if (session.Value.ExtraInfo != (uint)RemoteSessionLaunchOption.TEXT_CHAT_UI)
                                {
                                    continue;
                                }
                                else
                                {
                                    // wvCount restarts for each uuid. The first two chat-UI
                                    // WebViews on a server are passed over and only the third is
                                    // reported, so up to two such sessions per server do not count
                                    // as existing.
                                    wvCount++;
                                    if (wvCount < 3)
                                    {
                                        continue;
                                    }
                                    else
                                    {
                                        socketId = session.Key;
                                        isExisting = true;
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                if (session.Value.ExtraInfo == (uint)RemoteSessionLaunchOption.TEXT_CHAT_UI)
                                {
                                    continue;
                                }
                                else
                                {
                                    socketId = session.Key;
                                    isExisting = true;
                                    break;
                                }
                            }
                        }
                        else
                        {
                            // Any non-WebView session that passed the filter is a match at once.
                            socketId = session.Key;
                            isExisting = true;
                            break;
                        }
                    }
                }
            }

            return isExisting;
        }

        /// <summary>
        /// Returns false and leaves info null when socketId is not in CurrentSessions.
        /// </summary>
        public bool GetExistingSession(int socketId, out SessionStatusInfo info)
        {
            var result = false;
            info = null;

            SessionStatusInfo session;
            if (CurrentSessions.TryGetValue(socketId, out session))
            {
                result = true;
                info = session;
            }

            return result;
        }

        /// <summary>
        /// Applies changes in order: optional clear, then adds (set to 1), then removals (set to 0,
        /// and only for keys already present). When clear is true, removeList is ignored because
        /// the table has just been emptied and refilled from addList. A server that appears in both
        /// lists ends at 0.
        /// </summary>
        public bool UpdateFavoriteSrs(List<string> addList, List<string> removeList, bool clear)
        {
            bool result = false;
            if (clear)
            {
                FavoriteSrs.Clear();
            }

            if (addList != null)
            {
                foreach (var server in addList)
                {
                    FavoriteSrs.AddOrUpdate(server, 1);
                }
            }

            if(!clear && removeList != null)
            {
                foreach (var server in removeList)
                {
                    if (FavoriteSrs.ContainsKey(server))
                    {
                        FavoriteSrs[server] = 0;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Reads one saved login per subkey under Consts.REG_KEY_PATH in the current user's hive,
        /// and skips a subkey whose SPTName is missing or null. The password comes from SPTPWEX
        /// through DpapiDecryptData when present, otherwise from SPTPW through AesApiDecrypt.
        /// Accounts that are not SSO and end up without a password are dropped.
        /// </summary>
        public void LoadAccounts()
        {
            string baseKey = Consts.REG_KEY_PATH;
            string accountKey = String.Empty;
            var reg = new CRegistry(RegistryHive.CurrentUser, baseKey);
            List<string> keyList;
            if (reg.GetSubKeys(out keyList))
            {
                foreach (var id in keyList)
                {
                    accountKey = baseKey + @"\" + id;
                    using (var regAccount = new CRegistry(RegistryHive.CurrentUser, accountKey))
                    {
                        Object value;
                        if(!regAccount.GetValue("SPTName", out value))
                        {
                            continue;
                        }

                        if (value == null) continue;
                        ClientBaseSetting.LoginInfo user = new ClientBaseSetting.LoginInfo();
                        user.Account = (string)value;

                        // Password
                        var isV2 = regAccount.GetValue("SPTPWEX", out value);
                        byte[] decrypted = null;
                        if (isV2 && value != null)
                        {
                            decrypted = IRISUtil.DpapiDecryptData(value as byte[], IRISUtil.VerKey.Ver.DEFAULT, 1);
                        }
                        else if (regAccount.GetValue("SPTPW", out value) && value != null)
                        {
                            decrypted = AesApiCrypto.AesApiDecrypt(value as byte[], IRISUtil.VerKey.GetKey(IRISUtil.VerKey.Ver.DEFAULT));
                        }

                        if (decrypted != null)
                        {
                            user.Password = Encoding.UTF8.GetString(decrypted);
                        }
                        // SPTAM defaults to 0 when absent; AuthMethod has to be set before IsSSO
                        // is checked below.
                        user.AuthMethod = (CloudAuthMethod)regAccount.GetDWordValue("SPTAM", 0);

                        if (!user.IsSSO && string.IsNullOrEmpty(user.Password))
                            continue;

                        AddOrUpdateAccount(user.Account, user);
                    }
                }
            }
            reg.Dispose();
        }

        /// <summary>
        /// Rejects a null or empty account, or null info, with a log entry that records only 1 or 0
        /// for each argument. Otherwise it stores a new LoginInfo built from info rather than the
        /// caller's instance, replacing any entry for the same account.
        /// </summary>
        public void AddOrUpdateAccount(string account, ClientBaseSetting.LoginInfo info)
        {
            if (string.IsNullOrEmpty(account) || info == null)
            {
                CLogger.LOG_ERR(ModuleName, "Cannot add account({0}) & info({1})", !string.IsNullOrEmpty(account) ? 1 : 0, info != null ? 1 : 0);
                return;
            }
            var copyInfo = new ClientBaseSetting.LoginInfo(info);
            MyAccounts.AddOrUpdate(account, copyInfo);
        }

        /// <summary>
        /// scheduleNames items:
        ///  string - the name displayed in AccessTabPage's AccessDeviceListView
        ///  bool   - whether it's using conection pool
        /// </summary>
        /// <param name="id"></param>
        /// <param name="scheduleNames"></param>
        /// <returns></returns>
        public bool GetScheduleNamesById(int id, out List<ValueTuple<string, bool>> scheduleNames)
        {
            bool result = false;
            scheduleNames = new List<ValueTuple<string, bool>>();
            
            // Several ScheduleList entries can share one schedule Id, because the key also carries
            // the time slot, so every match becomes one item. Each label reads "HH:mm-HH:mm |
            // schedule | timeslot", the shape GetScheduleByGroupName splits back. StartTime and
            // EndTime are read through .Value, so a match without them throws.
            var schedules = ScheduleList.TryFindValues(o =>
            {
                return o.Id == id;
            });
            if (schedules != null)
            {
                foreach (var schedule in schedules)
                {
                    var item = new ValueTuple<string, bool>(
                            $"{schedule.StartTime.Value.ToString("HH:mm")}-{schedule.EndTime.Value.ToString("HH:mm")} | {schedule.ScheduleName} | {schedule.TimeSlotName}",
                            schedule.ConnectionPool >= 1);
                    scheduleNames.Add(item);
                }

                if(scheduleNames.Count > 0)
                {
                    result = true;
                }
            }
            return result;
        }

        /// <summary>
        /// Uses the same match and label as GetScheduleNamesById but keeps only the first match;
        /// with no match the tuple stays (null, false) and the method returns false.
        /// </summary>
        public bool GetScheduleNameById(int id, out ValueTuple<string, bool> scheduleInfo)
        {
            scheduleInfo = new ValueTuple<string, bool>();
            bool result = false;

            var schedules = ScheduleList.TryFindValues(o =>
            {
                return o.Id == id;
            });
            if (schedules != null && schedules.Count > 0)
            {
                var schedule = schedules.First();
                scheduleInfo = new ValueTuple<string, bool>(
                        $"{schedule.StartTime.Value.ToString("HH:mm")}-{schedule.EndTime.Value.ToString("HH:mm")} | {schedule.ScheduleName} | {schedule.TimeSlotName}",
                        schedule.ConnectionPool >= 1);
                result = true;
            }
            return result;
        }

        /// <summary>
        /// scheduleInfo items:
        ///  UInt64 - bit 0~31 - Schedule ID; bit 32~63 - TimeSlot ID
        ///  string - the name displayed in AccessTabPage's AccessDeviceListView
        ///  bool   - whether it's using conection pool
        /// </summary>
        /// <param name="scheduleId"></param>
        /// <param name="scheduleInfo"></param>
        /// <returns></returns>
        public bool GetScheduleNamesByScheduleId(int scheduleId, out List<ValueTuple<UInt64, string, bool>> scheduleInfo)
        {
            scheduleInfo = new List<ValueTuple<UInt64, string, bool>>();
            bool result = false;

            // Reads keys the way MakeScheduleGroupId builds them, with the schedule id in the
            // upper 32 bits, so key (7 << 32) | 2 matches scheduleId 7. Each pair's Key is
            // returned unchanged as the group id.
            var schedules = ScheduleList.TryFindPairsByKey(o => {
                return (long)((o >> 32) & (0xffffffff)) == scheduleId;
            });
            if (schedules != null && schedules.Count > 0)
            { 
                foreach (var schedule in schedules)
                {
                    scheduleInfo.Add(new ValueTuple<UInt64, string, bool>(schedule.Key,
                        $"{schedule.Value.StartTime.Value.ToString("HH:mm")}-{schedule.Value.EndTime.Value.ToString("HH:mm")} | {schedule.Value.ScheduleName} | {schedule.Value.TimeSlotName}",
                        schedule.Value.ConnectionPool >= 1));
                }

                result = true;
            }
            return result;
        }

        /// <summary>
        /// Parses a label built by the schedule-name methods back into its schedule. The split
        /// needs at least three parts; part 1 is matched as the schedule name and part 2 as the
        /// time slot name, so "09:00-18:00 | Office | Late" looks up Office and Late. The time
        /// range in part 0 is not compared.
        /// </summary>
        public bool GetScheduleByGroupName(string groupName, out Schedule sch)
        {
            bool result = false;
            sch = null;
            if (!string.IsNullOrEmpty(groupName))
            {
                

                // The separator is exactly one whitespace character, a pipe, and one whitespace
                // character. The timeout is 1000 ticks, which is 0.1 ms; past it, Regex throws
                // RegexMatchTimeoutException.
                string[] groupSections = System.Text.RegularExpressions.Regex.Split(groupName, @"\s\|\s", System.Text.RegularExpressions.RegexOptions.None, new TimeSpan(1000L));
                if (groupSections.Length >= 3)
                {
                    UInt64 gids;
                    if(ScheduleList.TryGetKey(o => o.ScheduleName == groupSections[1] && o.TimeSlotName == groupSections[2], out gids))
                    {
                        sch = ScheduleList[gids];
                        result = true;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Puts the schedule id into bits 32-63 and the time slot id into bits 0-31. Masking with
        /// 0xffffffff keeps a negative int from sign-extending into the other half; for example,
        /// (5, 3) gives 0x0000000500000003.
        /// </summary>
        public UInt64 MakeScheduleGroupId(int scheduleId, int timeslotId)
        {
            return (((UInt64)scheduleId & 0xffffffff) << 32) | ((UInt64)timeslotId & 0xffffffff);
        }

        /// <summary>
        /// Returns the OOBE link, paired with true only when the link is non-empty and ends with
        /// "/team_deployment". A missing Oobe gives an empty string and false; any other link is
        /// still returned, but with false.
        /// </summary>
        public ValueTuple<string, bool> GetOobeLink()
        {
            var oobeLink = String.Empty;
            var isFetchSuccess = false;
            if (Oobe != null)
            {
                oobeLink = Oobe.Link;
            }

            if(!string.IsNullOrEmpty(oobeLink) && oobeLink.EndsWith("/team_deployment"))
            {
                isFetchSuccess = true;
            }

            return new ValueTuple<string, bool>(oobeLink, isFetchSuccess);
        }

        /// <summary>
        /// Renames every tag whose Id matches, changing the stored objects in place, and returns
        /// false when none match.
        /// </summary>
        public bool UpdateGroupName(int id, string name)
        {
            var matches = TagList.TryFindValues(o => {
                return o.Id == id;
            });

            if (matches.Count <= 0)
                return false;

            foreach (var item in matches)
            {
                item.Name = name;
            }

            return true;
        }

        /// <summary>
        /// Searches device ids first and RDS ids second. The search stops after the first of these
        /// that finds anything, so a device match wins; only the first server found is returned, or
        /// null if there is none.
        /// </summary>
        public SRServer GetStreamerInfo(string uuid)
        {
            var result = GetStreamerInfo(uuid, TypeOfUniqueID.Device | TypeOfUniqueID.Rds);
            if (result.Count() > 0)
                return result.First();

            return null;
        }

        /// <summary>
        /// Walks the flag values in ascending order (Device, Rds, Schedule, Tag) and collects
        /// servers for every flag set in type, each read under _lockServers. id is cast to string
        /// for Device and Rds and to int for Schedule and Tag, so an id of the wrong type throws
        /// InvalidCastException. A non-empty result after Device or Rds ends the walk, while
        /// Schedule and Tag results add up.
        /// </summary>
        public IEnumerable<SRServer> GetStreamerInfo(object id, TypeOfUniqueID type)
        {
            List<SRServer> result = new List<SRServer>();

            foreach(TypeOfUniqueID enumType in Enum.GetValues(typeof(TypeOfUniqueID)))
            {
                // Enum.GetValues sorts by value, so NotSpecified (0xf) comes last; it is the union
                // of the other four flags, not a fifth id space.
                if(enumType == TypeOfUniqueID.NotSpecified)
                {
                    break;
                }

                if((type & enumType) == enumType)
                {
                    switch(enumType)
                    {
                        case TypeOfUniqueID.Device:
                            lock (_lockServers)
                            {
                                if (ComputerListData != null)
                                {
                                    var srs = ComputerListData.GetServer((string)id);
                                    if (srs != null)
                                    {
                                        result.Add(srs);
                                    }
                                }
                            }
                            break;
                        case TypeOfUniqueID.Rds:
                            lock (_lockServers)
                            {
                                if (ComputerListData != null)
                                {
                                    var srsByRdsId = ComputerListData.GetServerByRdsId((string)id);
                                    if (srsByRdsId != null)
                                    {
                                        result.AddRange(srsByRdsId);
                                    }
                                }
                            }
                            break;
                        case TypeOfUniqueID.Schedule:
                            lock (_lockServers)
                            {
                                if (ComputerListData != null)
                                {
                                    var srsByScheduleId = ComputerListData.GetServerByScheduleId((int)id);
                                    if (srsByScheduleId != null)
                                    {
                                        result.AddRange(srsByScheduleId);
                                    }
                                }
                            }
                            break;
                        case TypeOfUniqueID.Tag:
                            lock (_lockServers)
                            {
                                if (ComputerListData != null)
                                {
                                    var srsByTagId = ComputerListData.GetServerByTagId((int)id);
                                    if (srsByTagId != null)
                                    {
                                        result.AddRange(srsByTagId);
                                    }
                                }
                            }
                            break;
                        default:
                            CLogger.LOG_ERR(ModuleName, "Unknown ID type({0})", enumType.ToString());
                            continue;
                    }

                    if (result.Count > 0)
                    {
                        if (enumType == TypeOfUniqueID.Device)
                            break;
                        if (enumType == TypeOfUniqueID.Rds)
                            break;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Passes count and restart on to the computer list's own GetStreamerInfo. The results are
        /// copied into a new list inside the lock, so callers enumerate them without holding
        /// _lockServers; with no computer list the result is empty.
        /// </summary>
        public IEnumerable<SRServer> GetStreamerInfo(int count, bool restart)
        {
            List<SRServer> result = new List<SRServer>();
            lock (_lockServers)
            {
                if (ComputerListData != null)
                {
                    var srsList = ComputerListData.GetStreamerInfo(count, restart);
                    result.AddRange(srsList);
                }
            }
            return result;
        }
    }
}
