/*
 * Declares the managed bindings for a COM encryption control. CryptClass is a ComImport class, so
 * its extern methods have no managed bodies; the runtime forwards each call to the native object,
 * which keeps all key and error state. _DCrypt is the IDispatch interface, and its dispatch ids
 * match those on CryptClass. The two enums are arguments to the open methods. The sink helper
 * carries one integer cookie for the control's event interface.
 */
using System;
using System.Runtime;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Principal;
using System.Security;
using System.Runtime.CompilerServices;
using neoCRYPTLib;
namespace neoCRYPTLib
{
	/// <summary>
	/// Hidden from type-library browsers and exposes no class interface; its only state is the
	/// public cookie field.
	/// </summary>
	[TypeLibType(TypeLibTypeFlags.FHidden)]
	[ClassInterface(ClassInterfaceType.None)]
	public sealed class _DCryptEvents_SinkHelper : _DCryptEvents
	{
		public int m_dwCookie;
		/// <summary>
		/// The cookie starts at zero, and nothing in this file assigns it again.
		/// </summary>
		internal _DCryptEvents_SinkHelper()
		{
			this.m_dwCookie=0;
		}
	}
	/// <summary>
	/// The Guid is the class id the runtime uses to create the native object. The
	/// ComSourceInterfaces string is a null-separated list ending in a double null, and it names
	/// the single event interface.
	/// </summary>
	[Guid("FC789272-A346-4E8B-AF5B-0FF5D6AB4538")]
	[ComSourceInterfaces("neoCRYPTLib._DCryptEvents\0\0")]
	[ClassInterface(ClassInterfaceType.None)]
	[TypeLibType(TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FControl)]
	[ComImport]
	public class CryptClass : _DCrypt, Crypt, _DCryptEvents_Event
	{
		/// <summary>
		/// Dispatch id -552 is the standard id for an About box.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(-552)]
		public virtual extern void AboutBox();
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(3)]
		public virtual extern void Close();
		/// <summary>
		/// Data and the return value are marshalled as VARIANTs, so byte arrays or strings both
		/// fit. If Final is omitted, COM interop passes it as a missing-parameter VARIANT, and the
		/// native side picks its default.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(4)]
		[return: MarshalAs(UnmanagedType.Struct)]
		public virtual extern object Encrypt([MarshalAs(UnmanagedType.Struct)] [In] object Data, [MarshalAs(UnmanagedType.Struct)] [Optional] [In] object Final);
		/// <summary>
		/// Uses the same VARIANT marshalling and optional Final as Encrypt.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(5)]
		[return: MarshalAs(UnmanagedType.Struct)]
		public virtual extern object Decrypt([MarshalAs(UnmanagedType.Struct)] [In] object Data, [MarshalAs(UnmanagedType.Struct)] [Optional] [In] object Final);
		/// <summary>
		/// Takes any VARIANT and returns a BSTR; HEX2STR goes the other way and returns a VARIANT.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(6)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string STR2HEX([MarshalAs(UnmanagedType.Struct)] [In] object Data);
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(7)]
		[return: MarshalAs(UnmanagedType.Struct)]
		public virtual extern object HEX2STR([MarshalAs(UnmanagedType.BStr)] [In] string Str);
		/// <summary>
		/// Reports the native object's last error code. LastErrorMessage gives the matching text,
		/// so read both after a call before making the next one.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(8)]
		public virtual extern int LastError();
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(9)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string LastErrorMessage();
		/// <summary>
		/// In COM interop, CreateSalt is marshalled by default as a VARIANT_BOOL.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(10)]
		public virtual extern void OpenRC4([MarshalAs(UnmanagedType.BStr)] [In] string PASSWORD, [In] RC4HashALG HashAlgorithm, [In] bool CreateSalt);
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(11)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string GetCSPName();
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(12)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string GetContainerName();
		/// <summary>
		/// Reuses RC4HashALG as the hash selector and adds a DESBITS key-size and mode choice.
		/// </summary>
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(13)]
		public virtual extern void OpenDES([MarshalAs(UnmanagedType.BStr)] [In] string PASSWORD, [In] RC4HashALG HashAlgorithm, [In] DESBITS bits);
	}
	/// <summary>
	/// The ECB members equal their plain counterparts plus 4. For example, DES112ECB = 5 = DES112
	/// (1) | 4. Value 3 is not defined.
	/// </summary>
	[Guid("FAC47238-1B35-4046-991D-4F94FDB82D07")]
	public enum DESBITS
	{
		DES56 = 0,
		DES112 = 1,
		DES168 = 2,
		DES56ECB = 4,
		DES112ECB = 5,
		DES168ECB = 6,
	}
	/// <summary>
	/// Both OpenRC4 and OpenDES take this enum.
	/// </summary>
	[Guid("537A3E2E-F4F7-4157-BA90-B8F407B682A4")]
	public enum RC4HashALG
	{
		RC4HashMD5 = 0,
		RC4HashSHA = 1,
	}
	/// <summary>
	/// Because the interface is dispatch-only, calls bind by DispId, not by slot order. These ids
	/// must stay identical to the ones on CryptClass.
	/// </summary>
	[TypeLibType((short)4112)]
	[Guid("A795796F-8A04-466F-A0BF-AD80CAFD458C")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	[ComImport]
	public interface _DCrypt
	{
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(-552)]
		void AboutBox();
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(3)]
		void Close();
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(4)]
		[return: MarshalAs(UnmanagedType.Struct)]
		object Encrypt([MarshalAs(UnmanagedType.Struct)] [In] object Data, [MarshalAs(UnmanagedType.Struct)] [Optional] [In] object Final);
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(5)]
		[return: MarshalAs(UnmanagedType.Struct)]
		object Decrypt([MarshalAs(UnmanagedType.Struct)] [In] object Data, [MarshalAs(UnmanagedType.Struct)] [Optional] [In] object Final);
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(6)]
		[return: MarshalAs(UnmanagedType.BStr)]
		string STR2HEX([MarshalAs(UnmanagedType.Struct)] [In] object Data);
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(7)]
		[return: MarshalAs(UnmanagedType.Struct)]
		object HEX2STR([MarshalAs(UnmanagedType.BStr)] [In] string Str);
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(8)]
		int LastError();
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(9)]
		[return: MarshalAs(UnmanagedType.BStr)]
		string LastErrorMessage();
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(10)]
		void OpenRC4([MarshalAs(UnmanagedType.BStr)] [In] string PASSWORD, [In] RC4HashALG HashAlgorithm, [In] bool CreateSalt);
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(11)]
		[return: MarshalAs(UnmanagedType.BStr)]
		string GetCSPName();
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(12)]
		[return: MarshalAs(UnmanagedType.BStr)]
		string GetContainerName();
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[DispId(13)]
		void OpenDES([MarshalAs(UnmanagedType.BStr)] [In] string PASSWORD, [In] RC4HashALG HashAlgorithm, [In] DESBITS bits);
	}
}
