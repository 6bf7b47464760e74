/*
 * Names the hash algorithms that Open accepts, passed across COM as integers.
 */
namespace neoDIGESTLib
{
    using System.Runtime.InteropServices;

    [Guid("ED3C2683-9964-4278-A911-D4C12E2E07B5")]
    public enum HASHALG
    {
        HashMD5 = 0,
        HashSHA = 1,
    }
}
