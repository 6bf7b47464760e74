/*
 * Declares the dispatch-only COM interface that managed code uses to drive an external digest
 * component. Each call goes through IDispatch and is matched by its DispId, so the declaration
 * order does not matter. Changing a DispId would send the call to a different member or to none.
 * Object arguments and results cross as VARIANT, and strings cross as BSTR.
 */
namespace neoDIGESTLib
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// ComImport with this GUID binds the interface to the one the component registers, so the GUID
    /// must match it exactly.
    /// </summary>
    [ComImportAttribute()]
    [GuidAttribute("D31E7BD6-FCDE-46E1-B055-2B8CCF48D61D")]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDispatchable)]
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)]
    public interface _DDigest
    {
        [DispId(4)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void Close();
        
        /// <summary>
        /// The VARIANT result is turned into whatever managed type fits the value the component
        /// stores in it.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(5)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        object GetHashValue();
        
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(9)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        string LastErrorMessage();
        
        [DispId(6)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void Add([MarshalAs(UnmanagedType.Struct)] object Data);
        
        /// <summary>
        /// -552 is the standard ActiveX DISPID for showing an About box.
        /// </summary>
        [DispId(-552)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void AboutBox();
        
        [DispId(8)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        int LastError();
        
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(7)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        string Str2Hex([MarshalAs(UnmanagedType.Struct)] object Data);
        
        [DispId(3)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void Open(HASHALG Algorithm);
    }
}
