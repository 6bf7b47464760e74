/*
 * Implements the _DCryptEvents COM event interface and holds a reference to the AxCrypt control it
 * was constructed for.
 */
#pragma warning disable 1591

namespace AxneoCRYPTLib {
    /// <summary>
    /// ClassInterfaceType.None means COM generates no class interface, so callers reach this object
    /// only through the interfaces it implements.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)] 
    public class AxCryptEventMulticaster : neoCRYPTLib._DCryptEvents
    {
        private AxCrypt parent;
        
        public AxCryptEventMulticaster (AxCrypt parent)
        {
            this.parent = parent;
        }
    }
}
