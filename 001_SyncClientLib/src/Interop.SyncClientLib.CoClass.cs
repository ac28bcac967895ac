#pragma warning disable 1591

namespace SyncClientLib
{

    [global::System.Runtime.InteropServices.ComImport]
    [global::System.Runtime.InteropServices.Guid("0AB141C6-634E-40B5-91A1-3C2AAEBBE715")]
    [global::System.Runtime.InteropServices.CoClass(typeof(RAClientClass))]
    public interface RAClient : IRAClient, _IRAClientEvents_Event
    {
    }

    internal sealed partial class _IRAClientEvents_EventProvider
    {
        /// <summary>
        /// Unadvises every sink still connected and releases the connection point. Failures are
        /// ignored, as the object is going away.
        /// </summary>
        private void Finalize()
        {
            global::System.Threading.Monitor.Enter(this);
            try
            {
                if (m_ConnectionPoint != null)
                {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++)
                    {
                        _IRAClientEvents_SinkHelper sinkHelper = (_IRAClientEvents_SinkHelper)m_aEventSinkHelpers[i];
                        m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                    }
                    global::System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                }
            }
            catch (global::System.Exception)
            {
            }
            finally
            {
                global::System.Threading.Monitor.Exit(this);
            }
        }
    }
}
#pragma warning restore 1591
