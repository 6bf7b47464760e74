using System.Runtime.InteropServices;

namespace CALNEZO;

/// <summary>
/// The ref parameter must stay, matching DirData, DISPID 12, so a rewritten line reaches the component.
/// </summary>
[ComVisible(false)]
public delegate void __ftpneo_DirDataEventHandler([In][Out][MarshalAs(UnmanagedType.BStr)] ref string Data);
