namespace neoDIGESTLib
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// Coclass interface: _DDigest together with its events, created as DigestClass.
    /// </summary>
    [ComImport()]
    [Guid("D31E7BD6-FCDE-46E1-B055-2B8CCF48D61D")]
    [CoClassAttribute(typeof(DigestClass))]
    public interface Digest : _DDigest, _DDigestEvents_Event
    {
    }
}
