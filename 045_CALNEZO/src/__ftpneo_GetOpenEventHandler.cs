using System.Runtime.InteropServices;

namespace CALNEZO;

/// <summary>
/// Carries the local file name, matching GetOpen, DISPID 5.
/// </summary>
[ComVisible(false)]
public delegate void __ftpneo_GetOpenEventHandler([In][MarshalAs(UnmanagedType.BStr)] string SaveFileName);
