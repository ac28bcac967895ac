/*
 * Keeps a registry of open tabs keyed by a string UI key, where each entry holds a view model, a
 * template id and a socket id, and finds entries by key, view model type, attached window handle
 * or socket id. Adds, removes and most lookups take one shared lock around a concurrent
 * dictionary, while the Iterate methods and ContainsKey read the dictionary without it. A separate
 * auto-reset event acts as a popup gate. ExecuteAfterFirstTabReady takes the gate, then waits on
 * the UI dispatcher until a tab exists and its pages have loaded, runs the action with the first
 * enumerated tab's view model, and sets the gate again. WaitForReadyToPopup and SetReadyToPopup
 * let other code take and release the same gate directly.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.Flows
{
    /// <summary>
    /// One registry entry; its Key becomes the dictionary key, so TryAdd fails when another entry
    /// already uses the same Key.
    /// </summary>
    public class TabInfo
    {
        public int UITemplateId = -1; // -1 means not set
        public string Key = "";
        public ITabBase ViewModel;
        /// <summary>
        /// Left at 0, an entry will match FindBySocketId(0).
        /// </summary>
        public int SocketId = 0;
    }

    public class TabInfoCollection : ILogSource
    {
        public const int TIMESPAN_WAIT_FOR_POPUP_READY = 8000;
        /// <summary>
        /// Add, remove and most lookups hold this lock, so an enumeration inside it does not
        /// interleave with an add or remove made through this class.
        /// </summary>
        private readonly object _lock = new object();
        private ConcurrentDictionary<string, TabInfo> _items = new ConcurrentDictionary<string, TabInfo>();
        /// <summary>
        /// It starts signalled, so the first wait passes at once; being auto-reset, each successful
        /// wait closes the gate again until Set is called.
        /// </summary>
        private AutoResetEvent _popupReady = new AutoResetEvent(true);
        public string ModuleName { get => "TabInfoCollection"; }

        public int Count { get => _items.Count; }
        public bool IsEmpty { get => Count == 0; }

        /// <summary>
        /// Returns false for a null entry or for a key already present; the existing entry is kept,
        /// not replaced.
        /// </summary>
        public bool TryAdd(TabInfo tabInfo)
        {
            bool result = false;
            lock (_lock)
            {
                if (tabInfo != null && _items.TryAdd(tabInfo.Key, tabInfo))
                    result = true;
            }
            return result;
        }
        
        /// <summary>
        /// A null key returns false with ti set to null before the dictionary is touched, because
        /// ConcurrentDictionary throws on null keys.
        /// </summary>
        public bool TryRemove(string uiKey, out TabInfo ti)
        {
            bool result = false;
            if (uiKey == null)
            {
                ti = null;
                return result;
            }
            lock (_lock)
            {
                if (_items.TryRemove(uiKey, out ti))
                    result = true;
            }
            return result;
        }

        /// <summary>
        /// Runs without the lock, so entries added or removed during the loop may or may not be
        /// seen; the handler runs for every entry whose view model is a T, subclasses included.
        /// </summary>
        public void IterateTabAndDo<T>(Action<T> handler) where T : ITabBase
        {
            foreach (var item in _items)
            {
                if (item.Value.ViewModel is T)
                {
                    T vm = (T)item.Value.ViewModel;
                    handler(vm);
                }
            }
        }
        
        /// <summary>
        /// Each handler is awaited before the next entry is visited, so handlers run one after
        /// another and never in parallel.
        /// </summary>
        public async Task IterateTabAndDoAsync<T>(Func<T, Task> handler) where T : ITabBase
        {
            foreach (var item in _items)
            {
                if (item.Value.ViewModel is T)
                {
                    T vm = (T)item.Value.ViewModel;
                    await handler(vm);
                }
            }
        }

        public bool TryGetValue(string uiKey, out TabInfo ti)
        {
            return FindByKey(uiKey, out ti);
        }

        /// <summary>
        /// Which entry counts as first follows the dictionary's enumeration order, which is not
        /// insertion order.
        /// </summary>
        public bool FindFirst<T>(out T? item) where T : ITabBase
        {
            bool result = false;
            item = default;
            lock (_lock)
            {
                foreach (var pair in _items)
                {
                    if (pair.Value.ViewModel is T)
                    {
                        result = true;
                        item = (T)pair.Value.ViewModel;
                        break;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// The list is never null; it is empty, and the result is false, when nothing matches.
        /// </summary>
        public bool Finds<T>(out List<T?> list) where T : ITabBase
        {
            bool result = false;
            list = new List<T?>();
            lock (_lock)
            {
                foreach (var pair in _items)
                {
                    if (pair.Value.ViewModel is T)
                    {
                        result = true;
                        var item = (T)pair.Value.ViewModel;
                        list.Add(item);
                    }
                }
            }
            return result;
        }
        
        public bool FindByAttatchedWin(IntPtr hwnd, out TabInfo? tabInfo)
        {
            bool result = false;
            tabInfo = null;
            lock (_lock)
            {
                foreach (var pair in _items)
                {
                    if (pair.Value.ViewModel.HWNDAttached== hwnd)
                    {
                        tabInfo = pair.Value;
                        result = true;
                        break;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// The check and the read happen under one lock, so a TryRemove cannot slip in between them
        /// and make the indexer throw.
        /// </summary>
        public bool FindByKey(string key, out TabInfo? tabInfo)
        {
            bool result = false;
            tabInfo = null;
            lock (_lock)
            {
                if (_items.Keys.Contains(key))
                {
                    tabInfo = _items[key];
                    result = true;
                }
            }
            return result;
        }
        
        public bool FindByKeyAndType<T>(string key, out TabInfo? tabInfo)
        {
            bool result = false;
            // tabInfo is filled whenever the key exists, even when the type test then fails and
            // the method returns false.
            if (FindByKey(key, out tabInfo) && tabInfo.ViewModel is T)
            {
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Returns the first entry, in enumeration order, with that socket id.
        /// </summary>
        public bool FindBySocketId(int socketId, out TabInfo tabInfo)
        {
            bool result = false;
            tabInfo = null;
            lock (_lock)
            {
                foreach (var pair in _items)
                {
                    if (pair.Value.SocketId == socketId)
                    {
                        tabInfo = pair.Value;
                        result = true;
                        break;
                    }
                }
            }
            return result;
        }
 
        /// <summary>
        /// limitation: Can only return list of object of common parent type known
        /// </summary>
        public IEnumerable<ITabBase> GetTabCollection<T>(Predicate<T>? predicate=null)
        {
            IEnumerable<ITabBase> result = null;
            // The query is deferred: the lock covers only building it, so the filter runs later,
            // when the caller enumerates, outside the lock and against the dictionary as it is at
            // that time.
            if (predicate != null)
            {
                lock (_lock)
                {
                    result = _items.Where(t => {
                        if(t.Value.ViewModel is T)
                        {
                            T item = (T)t.Value.ViewModel;
                            return predicate(item);
                        }
                        return false;
                    }).Select(t => t.Value.ViewModel);
                }
            }
            else
            {
                lock (_lock)
                {
                    result = _items.Where(t => t.Value.ViewModel is T).Select(t => t.Value.ViewModel);
                }
            }
            return result;
        }

        public IEnumerable<TabInfo> GetTabInfoCollection(Predicate<TabInfo>? predicate = null)
        {
            // ToList runs the query inside the lock, so unlike GetTabCollection this returns a
            // snapshot that later adds or removes do not change.
            IEnumerable<TabInfo> returnList = null;
            if (predicate != null)
            {
                lock (_lock)
                {
                    returnList = _items.Select(o => o.Value).Where(o => predicate(o)).ToList();
                }
            }
            else
            {
                lock (_lock)
                {
                    returnList = _items.Select(o => o.Value).ToList();
                }
            }
            return returnList;
        }

        public IEnumerable<ITabBase> GetStandAloneWindowCollection()
        {
            IEnumerable<ITabBase> result = null;
            lock (_lock)
            {
                // This query is deferred in the same way; an entry counts only when its view model
                // implements IStandAloneWndModel and StandAloneWindow is true.
                result = _items
                    .Where(t =>
                    {
                        var vm = t.Value.ViewModel as IStandAloneWndModel;
                        return vm != null && vm.StandAloneWindow;
                    }
                    ).Select(t => t.Value.ViewModel);
            }
            return result;
        }

        public TabInfo? this[string uiKey]
        {
            get
            {
                TabInfo? result = null;
                lock (_lock)
                {
                    // Scans the entries linearly instead of doing a hashed lookup, and returns
                    // null rather than throwing when the key is absent.
                    foreach (var t in _items)
                    {
                        if (t.Key == uiKey)
                        {
                            result = t.Value;
                            break;
                        }
                    }
                }
                return result;
            }
        }

        public TabInfo? this[int index]
        {
            get
            {
                TabInfo? result = null;
                lock (_lock)
                {
                    if (!IsEmpty)
                    {
                        // The position refers to a fresh ToArray snapshot, whose order can shift
                        // as entries come and go; an empty collection gives null, but with 3
                        // entries, index 3 throws IndexOutOfRangeException.
                        result = _items.ToArray()[index].Value;
                    }
                }
                return result;
            }
        }

        public bool ContainsKey(string key)
        {
            // Reads the dictionary without the lock; a null key throws ArgumentNullException from
            // ConcurrentDictionary.
            return _items.ContainsKey(key);
        }

        /// <summary>
        /// the first tab ready
        /// 
        /// </summary>
        public void ExecuteAfterFirstTabReady(Action<ITabBase> action, int period=500)
        {
            int timeStart = Environment.TickCount;
            // Waits up to 5000 ms for the gate; if the gate does not open in time, the action is
            // silently dropped and nothing is queued. Once taken, the gate stays closed until the
            // callback's finally block sets it.
            if(_popupReady.WaitOne(5000))
            {

                CLogger.LOG_DEBUG(ModuleName, " popup {0} ms delayed", Environment.TickCount - timeStart);
                // BeginInvoke returns at once; the lambda runs on the UI thread, and each await on
                // Task.Delay yields that thread so tabs can keep being created and loaded
                // meanwhile.
                Application.Current.Dispatcher.BeginInvoke(new Func<Task>(async () =>
                {
                    int maxWaitingTime = TIMESPAN_WAIT_FOR_POPUP_READY;
                    int minWaitingTime = 100;
                    int timeElapsed = 0;
                    int timeStart = Environment.TickCount;
                    TabInfo tabInfo = null;
                    // Phase one polls every period ms until a tab exists or 8000 ms have passed
                    // since the callback started; with period 500 and no tab ever added, that is
                    // about 16 polls, after which it goes on with tabInfo still null.
                    while (timeElapsed < maxWaitingTime && Count==0)
                    {
                        await Task.Delay(period);
                        timeElapsed = Environment.TickCount - timeStart;
                    }

                    // enough time has passed. First fetch the first tab (maybe
                    // creation of ui is taking longer than videoconnectingtimeout)
                    foreach (var ti in _items)
                    {
                        // Phase two keeps the first enumerated entry and waits for each entry's
                        // PageLoaded in turn; the 8000 ms budget is shared with phase one, so once
                        // it is spent the remaining entries are passed over without waiting.
                        if (tabInfo == null)
                            tabInfo = ti.Value;
                        while (!ti.Value.ViewModel.PageLoaded && timeElapsed < maxWaitingTime)
                        {
                            await Task.Delay(period);
                            timeElapsed = Environment.TickCount - timeStart;
                        }
                    }

                    timeElapsed = Environment.TickCount - timeStart;
                    CLogger.LOG_INFO(ModuleName, " {0} ms delayed, enough?", timeElapsed);

                    // Keeps at least 100 ms between the callback starting and the action; for
                    // example, if a loaded tab was already present and 20 ms have passed, it waits
                    // 80 ms more.
                    if (timeElapsed < minWaitingTime)
                    {
                        await Task.Delay(minWaitingTime - timeElapsed);
                    }

                    CLogger.LOG_INFO(ModuleName, " {0} ms delayed, tab count={1}", Environment.TickCount - timeStart, Count);
                    try
                    {
                        // If no tab appeared within the budget, the action receives null.
                        action(tabInfo?.ViewModel);
                    }
                    catch (Exception ex)
                    {
                        CLogger.LOG_INFO(ModuleName, " popup action failed: {0}", ex);
                    }
                    finally
                    {
                        // Releases the gate taken above so the next waiter can proceed, even when
                        // the action throws.
                        _popupReady.Set();
                    }
                }));
            }
        }

        /// <summary>
        /// On true the caller holds the gate and has to call SetReadyToPopup afterwards; until then
        /// every later wait, including ExecuteAfterFirstTabReady's, times out.
        /// </summary>
        public bool WaitForReadyToPopup(int timeout)
        {
            var result = _popupReady.WaitOne(timeout);
            return result;
        }
        
        public void SetReadyToPopup()
        {
            // Setting an event that is already signalled leaves it signalled without counting, so
            // two calls still let only one waiter through.
            _popupReady.Set();
        }

        /// <summary>
        /// True when no popup holds the gate now (the gate is left as it was).
        /// </summary>
        public bool ReadyToPopup
        {
            get
            {
                // A zero-timeout wait consumes the signal, which is why the next line sets it
                // back; between those two lines another waiter sees the gate as closed.
                if (!_popupReady.WaitOne(0))
                    return false;
                _popupReady.Set();
                return true;
            }
        }

        public int TabCount => Count;

        /// <summary>
        /// Forgets the tab with that key, if there is one (a modal box shown as a tab).
        /// </summary>
        public bool TryExecClose(string key) => TryRemove(key, out _);

        public bool HasSosTab() => FindFirst(out TabSos _);

        public bool HasComputerListTab() => FindFirst(out TabComputerList _);

        /// <summary>
        /// The view model of the tab with this key, when it is a TabBase.
        /// </summary>
        public bool FindTab(string key, bool standAloneOnly, out TabBase tab)
        {
            tab = null;
            // A missing key or a view model that is not a TabBase gives false; with
            // standAloneOnly, the TabBase must also implement IStandAloneWndModel with
            // StandAloneWindow set to true.
            if (FindByKey(key, out TabInfo ti) && ti?.ViewModel is TabBase tb &&
                (!standAloneOnly || (tb as IStandAloneWndModel)?.StandAloneWindow == true))
            {
                tab = tb;
            }
            return tab != null;
        }
    }
}
