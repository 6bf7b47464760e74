/*
 * Finds a COM event connection point, by a fixed interface ID, on a container; the constructor
 * only stores the container, so the connection point and helper list stay null until Init runs.
 */
namespace neoCRYPTLib {
    internal sealed partial class _DCryptEvents_EventProvider : _DCryptEvents_Event, System.IDisposable {
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        private System.Collections.ArrayList m_aEventSinkHelpers;
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        private void Init() {
            System.Runtime.InteropServices.ComTypes.IConnectionPoint connectionPoint = null;
            System.Guid eventsInterfaceId = new System.Guid("01089c06-6f97-43c4-924a-e8badec21137");
            // The ID is passed by ref because the COM signature requires it.
            m_ConnectionPointContainer.FindConnectionPoint(ref eventsInterfaceId, out connectionPoint);
            m_ConnectionPoint = connectionPoint;
            m_aEventSinkHelpers = new System.Collections.ArrayList();
        }
        public _DCryptEvents_EventProvider(object connectionPointContainer) {
            m_ConnectionPointContainer = (System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)connectionPointContainer;
        }
        public void Dispose() {
            Finalize();
            // Stops the GC from running the finalizer again after the explicit call.
            System.GC.SuppressFinalize(this);
        }
    }
}
