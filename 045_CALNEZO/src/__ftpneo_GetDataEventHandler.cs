/*
 * Delegate matching GetData; the ref array lets a handler replace it.
 */
using System.Runtime.InteropServices;

namespace CALNEZO;

[ComVisible(false)]
public delegate void __ftpneo_GetDataEventHandler([In][Out] ref byte[] Data);
