/*
 * Declares a hidden, non-extensible COM interface that is reached only late-bound through
 * IDispatch, with fourteen void members numbered DispId 1 to 14. Besides trace, connect,
 * disconnect, command-done and error members, it has open, data and close sets for get, put and
 * directory listing. Each data member passes its buffer by reference, and separately declared
 * delegates mirror several of these signatures.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace CALNEZO;

/// <summary>
/// The Guid ties this type to the COM interface with that IID, and ComImport means the runtime
/// supplies no managed implementation.
/// </summary>
[Guid("452E09C3-A437-4E23-B170-1DBAF6F46232")]
[ComImport]
[TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
public interface __ftpneo
{
	/// <summary>
	/// Calls are matched by DispId, so each number must equal the member's id in the type library;
	/// renumbering would route calls to the wrong member.
	/// </summary>
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
	[DispId(1)]
	void Trace([In][MarshalAs(UnmanagedType.BStr)] string msg);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
	[DispId(2)]
	void Connected();

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
	[DispId(3)]
	void DisConnected([In] int code, [In][MarshalAs(UnmanagedType.BStr)] string msg);

	/// <summary>
	/// The code here is a 16-bit short, unlike the int codes of DisConnected and TransError, and
	/// must stay that width to match the dispatch signature.
	/// </summary>
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
	[DispId(4)]
	void CommandDone([In] short code, [In][MarshalAs(UnmanagedType.BStr)] string FtpCommand, [In][MarshalAs(UnmanagedType.BStr)] string msg);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
	[DispId(5)]
	void GetOpen([In][MarshalAs(UnmanagedType.BStr)] string SaveFileName);

	/// <summary>
	/// Data is marshaled both in and out by reference, so the callee may replace or resize the
	/// array and the caller sees the new one.
	/// </summary>
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
	[DispId(6)]
	void GetData([In][Out] ref byte[] Data);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
	[DispId(7)]
	void GetClose();

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
	[DispId(8)]
	void PutOpen([In][MarshalAs(UnmanagedType.BStr)] string LoadFileName);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
	[DispId(9)]
	void PutData([In][Out] ref byte[] Data);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
	[DispId(10)]
	void PutClose();

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
	[DispId(11)]
	void DirOpen();

	/// <summary>
	/// Unlike the byte-array data members, the buffer is a BSTR, passed both ways by reference in
	/// the same way.
	/// </summary>
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
	[DispId(12)]
	void DirData([In][Out][MarshalAs(UnmanagedType.BStr)] ref string Data);

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
	[DispId(13)]
	void DirClose();

	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
	[DispId(14)]
	void TransError([In] int Ecode, [In][MarshalAs(UnmanagedType.BStr)] string Description, [In][MarshalAs(UnmanagedType.BStr)] string Where);
}
