/*
 * Parameterless delegate matching PutClose, excluded from COM type export by ComVisible(false).
 */
using System.Runtime.InteropServices;

namespace CALNEZO;

[ComVisible(false)]
public delegate void __ftpneo_PutCloseEventHandler();
