/*
 * Tracks a session's retry loop through three things: a bit set of retry modes, an attempt counter
 * and a millisecond budget. From them it picks the wait before the next attempt, the status
 * message to show and whether retrying should stop. Callers turn modes on and off with
 * SetRetryMode, bump the counter with AttempRetryCount on each attempt, and poll IsMaxRetry;
 * GetReconnectTImespan and GetReconnectMessageType only read state. The init-retry and
 * auto-reconnect countdowns share the single _reconnectRemainMS counter, each measured from its
 * own Environment.TickCount stamp, so whichever was reset last owns the budget.
 */
using System;
using solmetix.Log;

namespace solmetix.Sessions
{
    public class AutoReconnect : ILogSource
    {
        /// <summary>
        /// Attempt caps; IsMaxRetry reads RECONNECT for plain retries and ELEVATE for the elevate
        /// and switch-user cap.
        /// </summary>
        public enum RETRY_MAX_ATTEMPT
        {
            RECONNECT = 3,
            FIRST_CONNECT = 3, // same as RECONNECT
            ELEVATE = 30,
            REQ_PERM = 10,
        }

        /// <summary>
        /// Waits in milliseconds returned by GetReconnectTImespan; ELEVATE also sets the 30 × 4000
        /// = 120000 ms time cap in IsMaxRetry.
        /// </summary>
        public enum RETRY_TIMESPAN
        {
            RECONNECT = 5000,
            RECONNECT_RELAY = 10000,
            ELEVATE = 4000,
            REBOOT_1ST = 60000,
            REBOOT = 30000,
            REQ_PERM = 3000,
            RDP_SWITCH_TMM = 3000,
        }

        /// <summary>
        /// Single-bit values so several modes can be active at once in _retryMode; UNDEFINED is 0,
        /// and IsInRetryMode takes it to mean any mode.
        /// </summary>
        public enum SESSION_RETRY_MODE
        {
            UNDEFINED       = 0,
            RECONNECT       = 1 << 0,
            SESSION_CHG     = 1 << 1,
            SOS_ELEVATE     = 1 << 2,
            SOS_REBOOT      = 1 << 3,
            INIT_RETRY      = 1 << 4,
            SOS_SWITCH_USER = 1 << 5,
            RDP_SWITCH_TMM = 1 << 6,
        }

        /// <summary>
        /// Bit set of the active SESSION_RETRY_MODE values.
        /// </summary>
        long _retryMode = 0;
        int _reconnectTime = 0;
        /// <summary>
        /// TickCount stamp of the last auto-reconnect budget update, where 0 means not yet stamped;
        /// it is also the start point for the elevate time cap.
        /// </summary>
        int _reconnectLast = 0;
        int _initRetryTime = 0;
        int _initRetryLast = 0;
        int _retryCount = 0;
        /// <summary>
        /// Remaining budget in ms, shared by the init-retry and auto-reconnect countdowns; at or
        /// below zero, IsMaxRetry reports the limit reached.
        /// </summary>
        int _reconnectRemainMS = 0;

        public virtual string ModuleName { get { return "AutoReconn"; } }

        public int RetryCount { get { return _retryCount; } }

        /// <summary>
        /// A zero or negative time disables the matching countdown; a positive init retry time
        /// starts the object already in INIT_RETRY mode.
        /// </summary>
        public AutoReconnect(int defaultReconnectTime = 0, int defaultInitRetryTime = 0)
        {
            _reconnectTime = defaultReconnectTime;
            _reconnectRemainMS = defaultReconnectTime;
            _reconnectLast = 0;

            _initRetryTime = defaultInitRetryTime;
            _initRetryLast = 0;
            if (_initRetryTime > 0)
            {
                SetRetryMode(SESSION_RETRY_MODE.INIT_RETRY, true);
            }
        }

        public void AttempRetryCount()
        {
            _retryCount++;
        }

        /// <summary>
        /// Clears every mode, INIT_RETRY included, and restores the full reconnect budget; the
        /// budget part does nothing when no reconnect time was given.
        /// </summary>
        public void Reset()
        {
            _retryCount = 0;
            _retryMode = 0;
            UpdateAutoReconnectRemainMS(-1);
        }

        public void SetRetryMode(SESSION_RETRY_MODE mode, bool set)
        {
            // Setting ORs the bit in and clearing ANDs with its complement, so other active modes
            // are kept.
            if (set) { _retryMode |= (int)mode; }
            else
            {
                _retryMode &= ~((long)mode);
            }
        }

        public bool IsInRetryMode(SESSION_RETRY_MODE mode)
        {
            // A real mode counts only when all of its bits are set; UNDEFINED instead asks whether
            // any mode is active.
            if (mode != SESSION_RETRY_MODE.UNDEFINED)
            {
                return (_retryMode & (int)mode) == (int)mode;
            }
            return _retryMode > 0;
        }

        /// <summary>
        /// Takes the first match in priority order. Elevate and switch user both wait 4000 ms and
        /// RDP switch waits 3000 ms. Reboot waits 60000 ms while _retryCount is at most 1 and 30000
        /// ms after that. Otherwise the wait is 5000 ms direct or 10000 ms through a relay.
        /// </summary>
        public int GetReconnectTImespan(bool relay)
        {
            if (IsInRetryMode(SESSION_RETRY_MODE.SOS_ELEVATE))
            {
                return (int)RETRY_TIMESPAN.ELEVATE;
            }

            if (IsInRetryMode(SESSION_RETRY_MODE.SOS_SWITCH_USER))
            {
                return (int)RETRY_TIMESPAN.ELEVATE;
            }

            if (IsInRetryMode(SESSION_RETRY_MODE.RDP_SWITCH_TMM))
            {
                return (int)RETRY_TIMESPAN.RDP_SWITCH_TMM;
            }

            if (IsInRetryMode(SESSION_RETRY_MODE.SOS_REBOOT))
            {
                if (_retryCount > 1)
                {
                    return (int)RETRY_TIMESPAN.REBOOT;
                }
                else
                {
                    return (int)RETRY_TIMESPAN.REBOOT_1ST;
                }
            }

            if (!relay)
            {
                return (int)RETRY_TIMESPAN.RECONNECT;
            }

            return (int)RETRY_TIMESPAN.RECONNECT_RELAY;
        }

        /// <summary>
        /// The priority here differs from GetReconnectTImespan: INIT_RETRY wins first, and with no
        /// matching mode the result is RECONNECTING.
        /// </summary>
        public SESSION_PROC_MSG_TYPE GetReconnectMessageType()
        {
            if (IsInRetryMode(SESSION_RETRY_MODE.INIT_RETRY))
            {
                return SESSION_PROC_MSG_TYPE.CONNECTING;
            }
            else if (IsInRetryMode(SESSION_RETRY_MODE.SOS_REBOOT))
            {
                return SESSION_PROC_MSG_TYPE.SYSTEM_REBOOTING;
            }
            else if (IsInRetryMode(SESSION_RETRY_MODE.SOS_ELEVATE))
            {
                return SESSION_PROC_MSG_TYPE.SESSION_AS_ADMIN;
            }
            else if (IsInRetryMode(SESSION_RETRY_MODE.SOS_SWITCH_USER))
            {
                return SESSION_PROC_MSG_TYPE.SESSION_SWITCH_USER;
            }
            else if (IsInRetryMode(SESSION_RETRY_MODE.SESSION_CHG))
            {
                return SESSION_PROC_MSG_TYPE.SESSION_LOGIN;
            }
            return SESSION_PROC_MSG_TYPE.RECONNECTING;
        }

        public bool IsMaxRetry(bool uriAutoReconnect)
        {
            // Retry attempt limiter:
            // If in some retry mode ignore limiter
            // Otherwise limit to 3 retries:
            if (IsInRetryMode(SESSION_RETRY_MODE.INIT_RETRY))
            {
                // The first init-retry check restarts the budget from _initRetryTime and stamps
                // the start; later checks subtract the time since the last stamp. Example: with
                // 20000 ms, checks at 0, 8000 and 23000 ms leave 20000, 12000 and -3000, so the
                // third check returns true and INIT_RETRY is cleared.
                if (_initRetryLast == 0)
                {
                    UpdateInitRetryRemainMS();
                    _initRetryLast = Environment.TickCount;
                }
                else
                {
                    UpdateInitRetryRemainMS(Environment.TickCount - _initRetryLast);
                }
                return (_reconnectRemainMS <= 0);
            }

            // Reboot and RDP switch retry with no cap at all.
            if (IsInRetryMode(SESSION_RETRY_MODE.SOS_REBOOT) ||
                IsInRetryMode(SESSION_RETRY_MODE.RDP_SWITCH_TMM))
            {
                return false;
            }
            if (IsInRetryMode(SESSION_RETRY_MODE.SOS_ELEVATE) ||
                IsInRetryMode(SESSION_RETRY_MODE.SOS_SWITCH_USER))
            {
                // Stops after 30 attempts or 120000 ms since _reconnectLast, whichever comes
                // first.
                int spentms = Environment.TickCount - _reconnectLast;
                CLogger.LOG_INFO(ModuleName, string.Format("SOS elevate or switch user retry ({0}) spent ({1})...", _retryCount, spentms));
                return ((_retryCount >= (int)RETRY_MAX_ATTEMPT.ELEVATE) || (spentms >= (int)RETRY_MAX_ATTEMPT.ELEVATE * (int)RETRY_TIMESPAN.ELEVATE));
            }

            if (uriAutoReconnect)
            {
                // With no stamp yet the budget is only checked, not spent;
                // UpdateAutoReconnectRemainMS spends it only while RECONNECT mode is set.
                if (_reconnectLast != 0)
                {
                    UpdateAutoReconnectRemainMS(Environment.TickCount - _reconnectLast);
                }
                return (_reconnectRemainMS <= 0);
            }

            // Plain retries stop after three attempts counted by AttempRetryCount.
            return (_retryCount >= (int)RETRY_MAX_ATTEMPT.RECONNECT);
        }

        /// <summary>
        /// Passing -1 restores the full reconnect budget and clears the stamp. Any other ms spends
        /// that much while RECONNECT is set, drops RECONNECT once the budget goes negative, and
        /// restamps _reconnectLast. Example: a budget of 10000 spent by 6000 and then 5000 leaves
        /// 4000 and then -1000.
        /// </summary>
        public void UpdateAutoReconnectRemainMS(int ms = -1)
        {
            // Do nothing if reconnection is not enabled for this instance
            if (_reconnectTime <= 0)
            {
                return;
            }

            // Reset to original expiration if request
            if (ms == -1)
            {
                _reconnectRemainMS = _reconnectTime;
                _reconnectLast = 0;
                CLogger.LOG_INFO(ModuleName, string.Format("Auto reconnect set ({0})", _reconnectRemainMS));
                return;
            }

            // Do nothin if reconnection is not in correct retry mode
            if (!IsInRetryMode(SESSION_RETRY_MODE.RECONNECT))
            {
                return;
            }

            // Update session expiration time
            _reconnectRemainMS -= ms;
            CLogger.LOG_INFO(ModuleName, string.Format("Auto reconnect spent ({0}) rm ({1})", ms, _reconnectRemainMS));
            if (_reconnectRemainMS < 0)
            {
                SetRetryMode(SESSION_RETRY_MODE.RECONNECT, false);
            }
            // Restamping makes the next IsMaxRetry call subtract only the time elapsed since this
            // update.
            _reconnectLast = Environment.TickCount;
        }

        /// <summary>
        /// Same countdown as UpdateAutoReconnectRemainMS, but for the init-retry phase: a reset
        /// overwrites the shared _reconnectRemainMS with _initRetryTime, and INIT_RETRY is cleared
        /// once the budget goes negative.
        /// </summary>
        public void UpdateInitRetryRemainMS(int ms = -1)
        {
            // Do nothing if initial retry is not enabled for this instance
            if (_initRetryTime <= 0)
            {
                return;
            }

            // Reset to original expiration if request
            if (ms == -1)
            {
                _reconnectRemainMS = _initRetryTime;
                _initRetryLast = 0;
                CLogger.LOG_INFO(ModuleName, string.Format("Init retry set ({0})", _reconnectRemainMS));
                return;
            }

            // Do nothin if reconnection is not in correct retry mode
            if (!IsInRetryMode(SESSION_RETRY_MODE.INIT_RETRY))
            {
                return;
            }

            // Update session expiration time
            _reconnectRemainMS -= ms;
            CLogger.LOG_INFO(ModuleName, string.Format("Init retry spent ({0}) rm ({1})", ms, _reconnectRemainMS));
            if (_reconnectRemainMS < 0)
            {
                SetRetryMode(SESSION_RETRY_MODE.INIT_RETRY, false);
            }
            _initRetryLast = Environment.TickCount;
        }

        /// <summary>
        /// Sets the stamp directly; the default 0 marks it unstamped, so the next auto-reconnect
        /// check spends no time.
        /// </summary>
        public void UpdateReconnectLast(int ms = 0)
        {
            _reconnectLast = ms;
        }
    }
}
