using System.Runtime.InteropServices;

namespace CALNEZO;

/// <summary>
/// Carries the trace text, matching Trace, DISPID 1.
/// </summary>
[ComVisible(false)]
public delegate void __ftpneo_TraceEventHandler([In][MarshalAs(UnmanagedType.BStr)] string msg);
