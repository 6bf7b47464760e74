namespace neoDIGESTLib
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// Source (events) dispinterface of the control; its id is the one _DDigestEvents_EventProvider.Init
    /// asks the connection point container for. The control fires no events the suite handles.
    /// </summary>
    [ComImport()]
    [Guid("55EDCD81-751B-4A89-8992-F07784E80DDC")]
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDispatchable)]
    public interface _DDigestEvents
    {
    }

    /// <summary>
    /// .NET event view of _DDigestEvents, served by _DDigestEvents_EventProvider.
    /// </summary>
    [ComEventInterfaceAttribute(typeof(_DDigestEvents), typeof(_DDigestEvents_EventProvider))]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    public interface _DDigestEvents_Event
    {
    }
}
