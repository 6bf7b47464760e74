using System.Runtime.InteropServices;

namespace neoCRYPTLib
{
	/// <summary>
	/// Source (events) dispinterface of the control; its id is the one _DCryptEvents_EventProvider.Init
	/// asks the connection point container for. The control fires no events the suite handles.
	/// </summary>
	[Guid("01089C06-6F97-43C4-924A-E8BADEC21137")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	[TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDispatchable)]
	[ComImport]
	public interface _DCryptEvents
	{
	}

	/// <summary>
	/// .NET event view of _DCryptEvents, served by _DCryptEvents_EventProvider.
	/// </summary>
	[ComEventInterface(typeof(_DCryptEvents), typeof(_DCryptEvents_EventProvider))]
	[TypeLibType(TypeLibTypeFlags.FHidden)]
	[ComVisible(false)]
	public interface _DCryptEvents_Event
	{
	}

	/// <summary>
	/// Coclass interface: _DCrypt together with its events, created as CryptClass.
	/// </summary>
	[Guid("A795796F-8A04-466F-A0BF-AD80CAFD458C")]
	[CoClass(typeof(CryptClass))]
	[ComImport]
	public interface Crypt : _DCrypt, _DCryptEvents_Event
	{
	}

	internal sealed partial class _DCryptEvents_EventProvider
	{
		/// <summary>
		/// Unadvises every sink helper and releases the connection point (called by Dispose).
		/// </summary>
		public void Finalize()
		{
			System.Threading.Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint != null)
				{
					foreach (_DCryptEvents_SinkHelper sinkHelper in m_aEventSinkHelpers)
					{
						m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
					}
					Marshal.ReleaseComObject(m_ConnectionPoint);
				}
			}
			catch (System.Exception)
			{
			}
			finally
			{
				System.Threading.Monitor.Exit(this);
			}
		}
	}
}
