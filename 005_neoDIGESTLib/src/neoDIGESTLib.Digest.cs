/*
 * Binds the creatable COM class by its CLSID, so constructing DigestClass asks COM to create the
 * registered component. Each extern member forwards to that component under the same DispId that
 * _DDigest uses. The class also exposes the Digest and _DDigestEvents_Event interfaces, which tie
 * its methods and event source to one object.
 */
namespace neoDIGESTLib
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport()]
    [Guid("F54AF0FA-101B-499B-9B74-3D3F6A572EAE")]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [ComSourceInterfacesAttribute("neoDIGESTLib._DDigestEvents\0\0")]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FControl)]
    public class DigestClass : _DDigest, Digest, _DDigestEvents_Event
    {
        /// <summary>
        /// These DispIds must equal those on _DDigest for the same members, because the DispId is
        /// what identifies each member to the component.
        /// </summary>
        [DispId(4)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void Close();
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(5)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern System.Object GetHashValue();
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(9)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern string LastErrorMessage();
        [DispId(6)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void Add([MarshalAs(UnmanagedType.Struct)] System.Object Data);
        [DispId(-552)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void AboutBox();
        [DispId(8)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern int LastError();
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(7)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern string Str2Hex([MarshalAs(UnmanagedType.Struct)] System.Object Data);
        /// <summary>
        /// The algorithm crosses as its enum integer value, so passing HashSHA sends 1 and passing
        /// HashMD5 sends 0.
        /// </summary>
        [DispId(3)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        public virtual extern void Open(HASHALG Algorithm);
    }
}
