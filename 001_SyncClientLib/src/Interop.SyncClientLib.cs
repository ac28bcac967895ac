/*
 * Exposes a COM sync client to .NET: RAClientClass hands Push, Pull, SendFile and the flag calls
 * straight to the COM object by dispatch ID, and its Progress event is routed through
 * _IRAClientEvents_Event to _IRAClientEvents_EventProvider. The provider looks up a connection
 * point on the COM object when the first handler is added. Each handler gets its own
 * _IRAClientEvents_SinkHelper, which the COM side calls back with a State, two strings and byte
 * counts. Each sink keeps the cookie from Advise so that remove can Unadvise it, and the
 * connection point is released when the last handler goes.
 */
#pragma warning disable 1591

namespace SyncClientLib
{

    [global::System.Runtime.InteropServices.Guid("A51E5F1B-A9E4-4537-8D2B-0B34DDC53A68")]
    public enum State
    {
        /// <summary>
        /// Values are numbered 0 to 9 in declaration order and cross the COM boundary as integers,
        /// so inserting or reordering members changes which code each name stands for.
        /// </summary>
        stateStart = 0,
        stateGenerating,
        stateSendingCopy,
        stateSendingUpdates,
        stateUpdatesSent,
        stateReceiving,
        stateWarning,
        stateInfo,
        stateError,
        stateComplete
    }

    [global::System.Runtime.InteropServices.Guid("7DE3DEA6-E046-4412-92F3-6994490961F5")]
    public enum StrongAlgorithm
    {
        /// <summary>
        /// The explicit values 0 to 3 are what crosses to the COM side; keep them fixed if members
        /// are renamed or added.
        /// </summary>
        Md5 = 0,
        Sha1 = 1,
        MD4 = 2,
        None = 3
    }

    /// <summary>
    /// Matches _IRAClientEvents.Progress parameter for parameter, with the BSTRs converted to .NET
    /// strings; ComVisible(false) keeps the delegate out of any exported type library.
    /// </summary>
    [global::System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _IRAClientEvents_ProgressEventHandler(State State, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string ProgressMessage, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string Filename, int BytesTransferred, int TotalBytes);

    /// <summary>
    /// Because of ComImport, new RAClientClass() creates the COM object named by this Guid, and
    /// every extern InternalCall member is routed by the runtime to that object instead of to a
    /// managed body.
    /// </summary>
    [global::System.Runtime.InteropServices.ClassInterface(global::System.Runtime.InteropServices.ClassInterfaceType.None)]
    [global::System.Runtime.InteropServices.TypeLibType(global::System.Runtime.InteropServices.TypeLibTypeFlags.FCanCreate | global::System.Runtime.InteropServices.TypeLibTypeFlags.FControl)]
    [global::System.Runtime.InteropServices.ComImport]
    [global::System.Runtime.InteropServices.ComSourceInterfaces("SyncClientLib._IRAClientEvents\0\0")]
    [global::System.Runtime.InteropServices.Guid("E5E29379-81A1-4AD0-9842-5E0B84670394")]
    public class RAClientClass : IRAClient, RAClient, _IRAClientEvents_Event
    {
        /// <summary>
        /// Dispatch IDs 1, 2, 16, 17 and 18 must match those in the type library; each string
        /// argument is marshalled as a BSTR.
        /// </summary>
        [global::System.Runtime.InteropServices.DispId(1)]
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        public virtual extern void Push([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string opCode);

        [global::System.Runtime.InteropServices.DispId(2)]
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        public virtual extern void Pull([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string opCode);

        [global::System.Runtime.InteropServices.DispId(16)]
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        public virtual extern void SendFile([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string Filename);

        /// <summary>
        /// SetFlag and GetFlag name the flag by string; which names are accepted and what comes
        /// back for an unknown one is up to the COM object.
        /// </summary>
        [global::System.Runtime.InteropServices.DispId(17)]
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        public virtual extern void SetFlag([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string FlagName, int FlagValue);

        [global::System.Runtime.InteropServices.DispId(18)]
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        public virtual extern int GetFlag([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string FlagName);

        /// <summary>
        /// Adding or removing a handler is sent by the runtime to _IRAClientEvents_EventProvider,
        /// the provider named in the ComEventInterface attribute on _IRAClientEvents_Event.
        /// </summary>
        public virtual extern event _IRAClientEvents_ProgressEventHandler Progress;
    }

    /// <summary>
    /// This is a dual interface, so callers can bind through either the vtable or IDispatch; member
    /// order and DispIds must stay as the type library lists them.
    /// </summary>
    [global::System.Runtime.InteropServices.ComImport]
    [global::System.Runtime.InteropServices.TypeLibType(global::System.Runtime.InteropServices.TypeLibTypeFlags.FDispatchable | global::System.Runtime.InteropServices.TypeLibTypeFlags.FNonExtensible | global::System.Runtime.InteropServices.TypeLibTypeFlags.FDual)]
    [global::System.Runtime.InteropServices.Guid("0AB141C6-634E-40B5-91A1-3C2AAEBBE715")]
    public interface IRAClient
    {
        [global::System.Runtime.InteropServices.DispId(1)]
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void Push([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string opCode);

        [global::System.Runtime.InteropServices.DispId(2)]
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void Pull([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string opCode);

        [global::System.Runtime.InteropServices.DispId(16)]
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void SendFile([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string Filename);

        [global::System.Runtime.InteropServices.DispId(17)]
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void SetFlag([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string FlagName, int FlagValue);

        [global::System.Runtime.InteropServices.DispId(18)]
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        int GetFlag([global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string FlagName);
    }

    /// <summary>
    /// The outgoing interface the COM object calls; it is IDispatch-only, so the COM side invokes
    /// Progress through DispId 1.
    /// </summary>
    [global::System.Runtime.InteropServices.ComImport]
    [global::System.Runtime.InteropServices.TypeLibType(global::System.Runtime.InteropServices.TypeLibTypeFlags.FDispatchable)]
    [global::System.Runtime.InteropServices.Guid("BB34DC48-6060-470D-96AB-69BC36125897")]
    [global::System.Runtime.InteropServices.InterfaceType(global::System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)]
    public interface _IRAClientEvents
    {
        [global::System.Runtime.InteropServices.DispId(1)]
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void Progress(State State, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string ProgressMessage, [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string Filename, int BytesTransferred, int TotalBytes);
    }

    /// <summary>
    /// There is one sink per subscribed handler: the COM object calls Progress on it, and the sink
    /// passes the call on to the single delegate it holds.
    /// </summary>
    [global::System.Runtime.InteropServices.ClassInterface(global::System.Runtime.InteropServices.ClassInterfaceType.None)]
    [global::System.Runtime.InteropServices.TypeLibType(global::System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
    public sealed class _IRAClientEvents_SinkHelper : _IRAClientEvents
    {
        /// <summary>
        /// The cookie returned by IConnectionPoint.Advise; the remove accessor passes it to
        /// Unadvise to detach exactly this sink.
        /// </summary>
        public int m_dwCookie;

        public _IRAClientEvents_ProgressEventHandler m_ProgressDelegate;

        public void Progress(State State, string ProgressMessage, string Filename, int BytesTransferred, int TotalBytes)
        {
            // A sink whose delegate is still null drops the event without error.
            if (m_ProgressDelegate != null)
            {
                m_ProgressDelegate.Invoke(State, ProgressMessage, Filename, BytesTransferred, TotalBytes);
                return;
            }
        }

        /// <summary>
        /// The constructor is internal, so only the provider creates sinks, and it fills in the
        /// cookie and delegate right after Advise.
        /// </summary>
        internal _IRAClientEvents_SinkHelper()
        {
            m_dwCookie = 0;
            m_ProgressDelegate = null;
        }
    }

    [global::System.Runtime.InteropServices.InterfaceType(global::System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)]
    [global::System.Runtime.InteropServices.ComEventInterface(typeof(_IRAClientEvents), typeof(_IRAClientEvents_EventProvider))]
    public interface _IRAClientEvents_Event
    {
        [method: global::System.Runtime.InteropServices.ComVisible(false)]
        event _IRAClientEvents_ProgressEventHandler Progress;
    }

    internal sealed partial class _IRAClientEvents_EventProvider : _IRAClientEvents_Event, global::System.IDisposable
    {
        /// <summary>
        /// Set from the constructor argument; the cast throws InvalidCastException if that object
        /// doesn't implement IConnectionPointContainer.
        /// </summary>
        private global::System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;

        /// <summary>
        /// Holds the live sinks in the order they were added; it is null before the first add and
        /// again after the last remove.
        /// </summary>
        private global::System.Collections.ArrayList m_aEventSinkHelpers;

        /// <summary>
        /// Null means the provider isn't connected, and the add accessor uses that to decide
        /// whether to call Init.
        /// </summary>
        private global::System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;

        private void Init()
        {
            global::System.Runtime.InteropServices.ComTypes.IConnectionPoint point = null;
            // The bytes form the interface ID passed to FindConnectionPoint; the point found is
            // used for all later Advise and Unadvise calls.
            global::System.Guid iID = new global::System.Guid(new byte[16]
            {
                72, 220, 52, 187, 96, 96, 13, 71, 150, 171,
                105, 188, 54, 18, 88, 151
            });
            m_ConnectionPointContainer.FindConnectionPoint(ref iID, out point);
            m_ConnectionPoint = point;
            // A new empty list replaces any earlier one, which is harmless because Init runs only
            // while m_ConnectionPoint is null, and at that point no sinks are registered.
            m_aEventSinkHelpers = new global::System.Collections.ArrayList();
        }

        public event _IRAClientEvents_ProgressEventHandler Progress
        {
            add
            {
                // lockTaken records whether Monitor.Enter succeeded, so finally calls Exit only
                // for a lock actually held; locking on this keeps add and remove from running at
                // the same time.
                bool lockTaken = false;
                try
                {
                    global::System.Threading.Monitor.Enter(this, ref lockTaken);
                    if (m_ConnectionPoint == null)
                    {
                        Init();
                    }
                    // Every add creates a new sink and a new Advise, even for a delegate already
                    // added, so a duplicate handler gets each event twice and needs two removes.
                    _IRAClientEvents_SinkHelper sinkHelper = new _IRAClientEvents_SinkHelper();
                    int dwCookie = 0;
                    m_ConnectionPoint.Advise(sinkHelper, out dwCookie);
                    sinkHelper.m_dwCookie = dwCookie;
                    // The delegate is stored after Advise; an event arriving between the two finds
                    // it null and the sink drops it.
                    sinkHelper.m_ProgressDelegate = value;
                    m_aEventSinkHelpers.Add(sinkHelper);
                }
                finally
                {
                    if (lockTaken)
                    {
                        global::System.Threading.Monitor.Exit(this);
                    }
                }
            }
            remove
            {
                bool lockTaken = false;
                try
                {
                    global::System.Threading.Monitor.Enter(this, ref lockTaken);
                    // Null means no handler was ever added or the last one was already removed, so
                    // removing does nothing.
                    if (m_aEventSinkHelpers == null)
                    {
                        return;
                    }
                    int count = m_aEventSinkHelpers.Count;
                    // count is read once, and the loop breaks right after RemoveAt, so the shifted
                    // indices are never walked; only the first sink whose delegate Equals value is
                    // detached, and an unknown handler changes nothing.
                    for (int i = 0; i < count; i++)
                    {
                        _IRAClientEvents_SinkHelper sinkHelper = (_IRAClientEvents_SinkHelper)m_aEventSinkHelpers[i];
                        if (sinkHelper.m_ProgressDelegate != null && sinkHelper.m_ProgressDelegate.Equals(value))
                        {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // count is the size before removal, so count <= 1 means the list is
                            // now empty. With two handlers, the first remove sees 2 and keeps the
                            // connection; the second sees 1, releases the point and nulls both
                            // fields, so a later add runs Init again.
                            if (count <= 1)
                            {
                                global::System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
                finally
                {
                    if (lockTaken)
                    {
                        global::System.Threading.Monitor.Exit(this);
                    }
                }
            }
        }

        /// <summary>
        /// Only stores the container; no COM call is made until the first handler is added.
        /// </summary>
        public _IRAClientEvents_EventProvider(object container)
        {
            m_ConnectionPointContainer = (global::System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)container;
        }

        public void Dispose()
        {
            // Calls Finalize directly, then tells the GC not to finalize this object again.
            Finalize();
            global::System.GC.SuppressFinalize(this);
        }
    }
}
#pragma warning restore 1591
