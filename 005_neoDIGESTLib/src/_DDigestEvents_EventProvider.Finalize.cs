/*
 * Tears down the event connection: with the provider locked, every advised sink is unadvised by
 * its own cookie and then the COM reference to the connection point is released.
 */
namespace neoDIGESTLib
{
    using System.Runtime.InteropServices;
    using System.Threading;

    internal sealed partial class _DDigestEvents_EventProvider
    {
        // Unadvises every sink helper and releases the connection point (called by Dispose)
        public void Finalize()
        {
            // Locking the provider means only one thread walks the sink list and releases the
            // connection point at a time.
            Monitor.Enter(this);
            try
            {
                // The connection point is null when no connection was made, so there is nothing to
                // undo.
                if (m_ConnectionPoint != null)
                {
                    foreach (_DDigestEvents_SinkHelper sinkHelper in m_aEventSinkHelpers)
                    {
                        m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                    }
                    // The connection point is released only after every cookie has been unadvised.
                    Marshal.ReleaseComObject(m_ConnectionPoint);
                }
            }
            catch (System.Exception)
            {
            }
            finally
            {
                // This runs even after an exception has been swallowed, so the lock is always
                // released.
                Monitor.Exit(this);
            }
        }
    }
}
