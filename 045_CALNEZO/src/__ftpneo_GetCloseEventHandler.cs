/*
 * Parameterless delegate matching GetClose, excluded from COM type export by ComVisible(false).
 */
using System.Runtime.InteropServices;

namespace CALNEZO;

[ComVisible(false)]
public delegate void __ftpneo_GetCloseEventHandler();
