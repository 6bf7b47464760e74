namespace neoDIGESTLib
{
    using System.Collections;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;

    // Event provider wrapper class
    internal sealed partial class _DDigestEvents_EventProvider : _DDigestEvents_Event, System.IDisposable
    {
        private IConnectionPointContainer m_ConnectionPointContainer;
        private ArrayList m_aEventSinkHelpers;
        private IConnectionPoint m_ConnectionPoint;

        private void Init()
        {
            IConnectionPoint tempConnectionPoint = null;
            // Identifies the event interface whose connection point is requested; the bytes must
            // match that interface exactly.
            System.Guid tempGuid = new System.Guid(new byte[] { 0x81, 0xcd, 0xed, 0x55, 0x1b, 0x75, 0x89, 0x4a, 0x89, 0x92, 0xf0, 0x77, 0x84, 0xe8, 0x0d, 0xdc });

            // Find the connection point object for the specified connection point interface
            m_ConnectionPointContainer.FindConnectionPoint(ref tempGuid, out tempConnectionPoint);
            m_ConnectionPoint = (IConnectionPoint)tempConnectionPoint;

            // Create an ArrayList to hold event sink helpers
            m_aEventSinkHelpers = new ArrayList();
        }

        public _DDigestEvents_EventProvider(object container)
        {
            // Throws InvalidCastException unless container implements IConnectionPointContainer;
            // no connection point is looked up until Init runs.
            m_ConnectionPointContainer = (IConnectionPointContainer)container;
        }

        // Dispose
        public void Dispose()
        {
            // Cleanup runs first, then finalization is suppressed so the finalizer never repeats
            // it.
            Finalize();

            // Suppress the finalize since Dispose got called
            System.GC.SuppressFinalize(this);
        }
    }
}
