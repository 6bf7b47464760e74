/*
 * Receives the neoDIGESTLib COM digest events on behalf of the AxDigest control it is given.
 */
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace AxneoDIGESTLib {
    /// <summary>
    /// ClassInterfaceType.None exposes only the implemented event interface to COM.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
	public class AxDigestEventMulticaster : neoDIGESTLib._DDigestEvents {
	
		private AxDigest parent;
	
		public AxDigestEventMulticaster(AxDigest parent) {
			this.parent = parent;
		}
	}
}
