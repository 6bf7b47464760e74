using System.Runtime.InteropServices;

namespace CALNEZO;

/// <summary>
/// Carries the local file name, matching PutOpen, DISPID 8.
/// </summary>
[ComVisible(false)]
public delegate void __ftpneo_PutOpenEventHandler([In][MarshalAs(UnmanagedType.BStr)] string LoadFileName);
