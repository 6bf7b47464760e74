/*
 * Delegate matching PutData; the ref array lets a handler replace it.
 */
using System.Runtime.InteropServices;

namespace CALNEZO;

[ComVisible(false)]
public delegate void __ftpneo_PutDataEventHandler([In][Out] ref byte[] Data);
