/*
 * Receives _DDigestEvents callbacks from the digest component and keeps the cookie of its
 * connection-point registration.
 */
namespace neoDIGESTLib
{
    using System.Runtime.InteropServices;

    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FHidden)]
    public sealed class _DDigestEvents_SinkHelper : _DDigestEvents
    {
        public int m_dwCookie;
        
        internal _DDigestEvents_SinkHelper()
        {
            // The field is public, so the cookie stays zero until code outside this class assigns
            // it.
            m_dwCookie = 0;
        }
    }
}
