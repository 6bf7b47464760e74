using System.Runtime.InteropServices;

namespace CALNEZO;

/// <summary>
/// Carries the code and text, matching DisConnected, DISPID 3.
/// </summary>
[ComVisible(false)]
public delegate void __ftpneo_DisConnectedEventHandler([In] int code, [In][MarshalAs(UnmanagedType.BStr)] string msg);
