using System.Runtime.InteropServices;

namespace CALNEZO;

/// <summary>
/// Carries the reply code, the command and the reply text, matching CommandDone, DISPID 4.
/// </summary>
[ComVisible(false)]
public delegate void __ftpneo_CommandDoneEventHandler([In] short code, [In][MarshalAs(UnmanagedType.BStr)] string FtpCommand, [In][MarshalAs(UnmanagedType.BStr)] string msg);
