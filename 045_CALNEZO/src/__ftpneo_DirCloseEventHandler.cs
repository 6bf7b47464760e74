/*
 * Parameterless delegate matching DirClose, excluded from COM type export by ComVisible(false).
 */
using System.Runtime.InteropServices;

namespace CALNEZO;

[ComVisible(false)]
public delegate void __ftpneo_DirCloseEventHandler();
