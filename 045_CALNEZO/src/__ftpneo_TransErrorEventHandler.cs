using System.Runtime.InteropServices;

namespace CALNEZO;

/// <summary>
/// Carries the error code, its text and where it arose, matching TransError, DISPID 14.
/// </summary>
[ComVisible(false)]
public delegate void __ftpneo_TransErrorEventHandler([In] int Ecode, [In][MarshalAs(UnmanagedType.BStr)] string Description, [In][MarshalAs(UnmanagedType.BStr)] string Where);
