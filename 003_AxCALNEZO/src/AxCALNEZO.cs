/*
 * Hosts a COM control, identified by a fixed CLSID, in Windows Forms through AxHost so a form can
 * use its properties, methods and events. AxHost creates the control from that CLSID, calls
 * AttachInterfaces to store the typed interface in ocx, and calls CreateSink to register an event
 * sink with the control. Every property accessor and public method forwards to ocx and throws
 * InvalidActiveXStateException while ocx is still null. Notifications come back the other way: the
 * internal RaiseOn methods hand them to whatever handlers the form attached. The small classes at
 * the end carry the arguments of those events.
 */
namespace AxCALNEZO
{
using System;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.ComponentModel;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.Drawing;using System.Reflection;
using System.Security.Permissions;




/// <summary>
/// DefaultEvent makes the designer create a Trace handler when the control is double-clicked.
/// ClsidAttribute repeats the CLSID that the constructor passes to AxHost.
/// </summary>
[DefaultEvent("Trace")]
[DesignTimeVisible(true)]
[ClsidAttribute("{0335790b-6009-446c-bbe7-d4d5483df894}")]
public class Axftpneo : AxHost
{
	/// <summary>
	/// Typed interface on the live COM object. It stays null until AttachInterfaces succeeds, and
	/// until then every public member throws.
	/// </summary>
	private CALNEZO._ftpneo ocx;

	/// <summary>
	/// The sink object registered with the control's connection point. A reference is kept here so
	/// it lives as long as the connection.
	/// </summary>
	private AxftpneoEventMulticaster eventMulticaster;

	/// <summary>
	/// Connection to the control's event source. DetachSink calls Disconnect on it to stop events.
	/// </summary>
	private AxHost.ConnectionPointCookie cookie;

    /// <summary>
    /// AxHost uses this CLSID string to create the COM object. No interface is available yet, so
    /// ocx is still null when the constructor returns.
    /// </summary>
    public Axftpneo() : base("0335790b-6009-446c-bbe7-d4d5483df894") 
	{
		// Points the designer's About command at ShowAboutBox, which throws if the control has not
		// been created yet.
		SetAboutBoxDelegate(new AxHost.AboutBoxDelegate(ShowAboutBox));
	}



	/// <summary>
	/// Like every property below, this one is hidden from designer serialization, so its value is
	/// never written into InitializeComponent. It must be set in code after the control exists. The
	/// DispId values match the dispatch IDs of the COM members.
	/// </summary>
	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
	[DispId(1073938480)]
	public virtual bool TraceOn
	{
		// Each accessor first checks ocx and reports the property name and whether it was a get or
		// a set. Only then does it read or write straight through to the COM object, with no local
		// copy.
		get 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("TraceOn", AxHost.ActiveXInvokeKind.PropertyGet);
			}
			return ((bool)(ocx.TraceOn));
		}
		set 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("TraceOn", AxHost.ActiveXInvokeKind.PropertySet);
			}
			ocx.TraceOn = value;
		}
	}

	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
	[DispId(1745027085)]
	public virtual string port
	{
		get 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("port", AxHost.ActiveXInvokeKind.PropertyGet);
			}
			return ((string)(ocx.port));
		}
		set 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("port", AxHost.ActiveXInvokeKind.PropertySet);
			}
			ocx.port = value;
		}
	}

	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
	[DispId(1745027084)]
	public virtual bool Passive
	{
		get 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("Passive", AxHost.ActiveXInvokeKind.PropertyGet);
			}
			return ((bool)(ocx.Passive));
		}
		set 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("Passive", AxHost.ActiveXInvokeKind.PropertySet);
			}
			ocx.Passive = value;
		}
	}

	[DispId(1745027083)]
	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
	public virtual string Account
	{
		get 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("Account", AxHost.ActiveXInvokeKind.PropertyGet);
			}
			return ((string)(ocx.Account));
		}
		set 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("Account", AxHost.ActiveXInvokeKind.PropertySet);
			}
			ocx.Account = value;
		}
	}

	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
	[DispId(1745027082)]
	public virtual string Rest
	{
		get 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("Rest", AxHost.ActiveXInvokeKind.PropertyGet);
			}
			return ((string)(ocx.Rest));
		}
		set 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("Rest", AxHost.ActiveXInvokeKind.PropertySet);
			}
			ocx.Rest = value;
		}
	}

	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
	[DispId(1745027081)]
	public virtual string License
	{
		get 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("License", AxHost.ActiveXInvokeKind.PropertyGet);
			}
			return ((string)(ocx.License));
		}
		set 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("License", AxHost.ActiveXInvokeKind.PropertySet);
			}
			ocx.License = value;
		}
	}

	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
	[DispId(1745027080)]
	public virtual string PreCommand
	{
		get 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("PreCommand", AxHost.ActiveXInvokeKind.PropertyGet);
			}
			return ((string)(ocx.PreCommand));
		}
		set 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("PreCommand", AxHost.ActiveXInvokeKind.PropertySet);
			}
			ocx.PreCommand = value;
		}
	}

	[DispId(1745027079)]
	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
	public virtual string Copyright
	{
		get 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("Copyright", AxHost.ActiveXInvokeKind.PropertyGet);
			}
			return ((string)(ocx.Copyright));
		}
		set 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("Copyright", AxHost.ActiveXInvokeKind.PropertySet);
			}
			ocx.Copyright = value;
		}
	}

	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
	[DispId(1745027078)]
	public virtual string Filetype
	{
		get 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("Filetype", AxHost.ActiveXInvokeKind.PropertyGet);
			}
			return ((string)(ocx.Filetype));
		}
		set 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("Filetype", AxHost.ActiveXInvokeKind.PropertySet);
			}
			ocx.Filetype = value;
		}
	}

	[DispId(1745027077)]
	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
	public virtual string FileCode
	{
		get 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("FileCode", AxHost.ActiveXInvokeKind.PropertyGet);
			}
			return ((string)(ocx.FileCode));
		}
		set 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("FileCode", AxHost.ActiveXInvokeKind.PropertySet);
			}
			ocx.FileCode = value;
		}
	}

	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
	[DispId(1745027076)]
	public virtual string SysCode
	{
		get 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("SysCode", AxHost.ActiveXInvokeKind.PropertyGet);
			}
			return ((string)(ocx.SysCode));
		}
		set 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("SysCode", AxHost.ActiveXInvokeKind.PropertySet);
			}
			ocx.SysCode = value;
		}
	}

	/// <summary>
	/// Has only a getter, so assigning FtpCommand from .NET code will not compile.
	/// </summary>
	[DispId(1745027075)]
	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
	public virtual string FtpCommand
	{
		get 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("FtpCommand", AxHost.ActiveXInvokeKind.PropertyGet);
			}
			return ((string)(ocx.FtpCommand));
		}
	}

	[DispId(1745027074)]
	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
	public virtual int NoopTime
	{
		get 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("NoopTime", AxHost.ActiveXInvokeKind.PropertyGet);
			}
			return ((int)(ocx.NoopTime));
		}
		set 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("NoopTime", AxHost.ActiveXInvokeKind.PropertySet);
			}
			ocx.NoopTime = value;
		}
	}

	[DispId(1745027073)]
	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
	public virtual int ConnectTimeout
	{
		get 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("ConnectTimeout", AxHost.ActiveXInvokeKind.PropertyGet);
			}
			return ((int)(ocx.ConnectTimeout));
		}
		set 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("ConnectTimeout", AxHost.ActiveXInvokeKind.PropertySet);
			}
			ocx.ConnectTimeout = value;
		}
	}

	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
	[DispId(1745027072)]
	public virtual int TransTimeout
	{
		get 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("TransTimeout", AxHost.ActiveXInvokeKind.PropertyGet);
			}
			return ((int)(ocx.TransTimeout));
		}
		set 
		{
			if (ocx == null) 
			{
				throw new AxHost.InvalidActiveXStateException("TransTimeout", AxHost.ActiveXInvokeKind.PropertySet);
			}
			ocx.TransTimeout = value;
		}
	}

	/// <summary>
	/// Events are declared with plain C# field-like syntax. They fire only through the RaiseOn
	/// methods below and do nothing when no handler is attached.
	/// </summary>
	public event __ftpneo_TraceEventHandler Trace;

	public event EventHandler Connected;

	public event __ftpneo_DisConnectedEventHandler DisConnected;

	public event __ftpneo_CommandDoneEventHandler CommandDone;

	public event __ftpneo_GetOpenEventHandler GetOpen;

	public event __ftpneo_GetDataEventHandler GetData;

	public event EventHandler GetClose;

	public event __ftpneo_PutOpenEventHandler PutOpen;

	public event __ftpneo_PutDataEventHandler PutData;

	public event EventHandler PutClose;

	public event EventHandler DirOpen;

	public event __ftpneo_DirDataEventHandler DirData;

	public event EventHandler DirClose;

	public event __ftpneo_TransErrorEventHandler TransError;

	/// <summary>
	/// Also registered as the About box delegate in the constructor. It calls the control's own
	/// about method.
	/// </summary>
	public virtual void ShowAboutBox()
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("ShowAboutBox", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.ShowAboutBox();
	}

	/// <summary>
	/// Passes all three strings unchanged to the COM method. Any COMException it raises reaches the
	/// caller directly.
	/// </summary>
	public virtual void Connect(string remoteHost, string username, string password)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("Connect", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.Connect(remoteHost, username, password);
	}

	public virtual void Abend()
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("Abend", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.Abend();
	}

	public virtual void DisConnect()
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("DisConnect", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.DisConnect();
	}

	public virtual void Login(string username, string password)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("Login", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.Login(username, password);
	}

	public virtual void Cd(string directory)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("Cd", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.Cd(directory);
	}

	public virtual void Cwd(string directory)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("Cwd", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.Cwd(directory);
	}

    public virtual void Pwd()
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("Pwd", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.Pwd();
	}

	public virtual void FileSize(string file)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("FileSize", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.FileSize(file);
	}

	/// <summary>
	/// Calls the same COM Dir method as the overload below, with an empty string as its single
	/// argument, through reflection on the interface type. MethodInfo.Invoke wraps any exception
	/// from the call in TargetInvocationException. Callers therefore see a different exception type
	/// here than from Dir(string).
	/// </summary>
	public virtual void Dir()
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("Dir", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		// The argument array must match the COM method's parameter count, which is one for Dir.
		// The length-one array has a length of one for that reason.
		object[] paramsArray = new object[1];
		paramsArray[0] = "";
		Type _ocxType = typeof(CALNEZO._ftpneo);
		MethodInfo methodInfo = _ocxType.GetMethod("Dir");
		// GetMethod looks the method up by name only. It would throw AmbiguousMatchException if
		// the interface declared more than one member named Dir.
		methodInfo.Invoke(ocx, paramsArray);
	}

	/// <summary>
	/// Direct early-bound call. Exceptions are not wrapped, unlike the parameterless overload.
	/// </summary>
	public virtual void Dir(string file)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("Dir", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.Dir(file);
	}

	/// <summary>
	/// Same reflection pattern as Dir(): the single argument is an empty string, and exceptions
	/// arrive wrapped in TargetInvocationException.
	/// </summary>
	public virtual void Ls()
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("Ls", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		object[] paramsArray = new object[1];
		paramsArray[0] = "";
		Type _ocxType = typeof(CALNEZO._ftpneo);
		MethodInfo methodInfo = _ocxType.GetMethod("Ls");
		methodInfo.Invoke(ocx, paramsArray);
	}

	public virtual void Ls(string file)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("Ls", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.Ls(file);
	}

	/// <summary>
	/// Calls the two-argument COM GetFile through reflection. The given file name goes in the first
	/// slot and an empty string in the second.
	/// </summary>
	public virtual void GetFile(string file)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("GetFile", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		// Array length two matches the two parameters of the COM GetFile. A mismatched length
		// makes Invoke throw TargetParameterCountException.
		object[] paramsArray = new object[2];
		paramsArray[0] = file;
		paramsArray[1] = "";
		Type _ocxType = typeof(CALNEZO._ftpneo);
		MethodInfo methodInfo = _ocxType.GetMethod("GetFile");
		methodInfo.Invoke(ocx, paramsArray);
	}

	public virtual void GetFile(string file, string localFile)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("GetFile", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.GetFile(file, localFile);
	}

	/// <summary>
	/// Same pattern as GetFile(string). The two-element array holds the file name and an empty
	/// string, passed to the COM PutFile by reflection.
	/// </summary>
	public virtual void PutFile(string file)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("PutFile", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		object[] paramsArray = new object[2];
		paramsArray[0] = file;
		paramsArray[1] = "";
		Type _ocxType = typeof(CALNEZO._ftpneo);
		MethodInfo methodInfo = _ocxType.GetMethod("PutFile");
		methodInfo.Invoke(ocx, paramsArray);
	}

	public virtual void PutFile(string file, string localFile)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("PutFile", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.PutFile(file, localFile);
	}

	public virtual void AppendFile(string file)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("AppendFile", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.AppendFile(file);
	}

	public virtual void Noop()
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("Noop", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.Noop();
	}

	public virtual void Delete(string file)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("Delete", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.Delete(file);
	}

	public virtual void MkDir(string directory)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("MkDir", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.MkDir(directory);
	}

	public virtual void RmDir(string directory)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("RmDir", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.RmDir(directory);
	}

	public virtual void Rename(string fileFrom, string fileTo)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("Rename", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.Rename(fileFrom, fileTo);
	}

	public virtual void Abort()
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("Abort", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.Abort();
	}

	public virtual void SiteCommand(string localCommand)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("SiteCommand", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.SiteCommand(localCommand);
	}

	public virtual void QuoteCommand(string extraCommand)
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("QuoteCommand", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		ocx.QuoteCommand(extraCommand);
	}

	/// <summary>
	/// Returns the COM method's result unchanged, and throws like the other members when ocx is
	/// null.
	/// </summary>
	public virtual bool IsIdle()
	{
		if (ocx == null) 
		{
			throw new AxHost.InvalidActiveXStateException("IsIdle", AxHost.ActiveXInvokeKind.MethodInvoke);
		}
		bool IsIdle_result = ocx.IsIdle();
		return IsIdle_result;
	}



	/// <summary>
	/// AxHost calls this after the control is created. If building the sink or the connection point
	/// fails, the empty catch swallows the error. The host then keeps working, but none of the
	/// events below ever fire.
	/// </summary>
	protected override void CreateSink()
	{
		try 
		{
			// The multicaster gets this wrapper so it can reach the internal RaiseOn methods.
			eventMulticaster = new AxftpneoEventMulticaster(this);
			// Connects the sink to the control's source interface. The cookie keeps the connection
			// so DetachSink can undo it.
			cookie = new AxHost.ConnectionPointCookie(ocx, eventMulticaster, typeof(CALNEZO.__ftpneo));
		}
		catch (Exception) 
		{
		}
	}

	/// <summary>
	/// If CreateSink failed, cookie is null here. The resulting exception is caught and ignored, so
	/// detaching never throws.
	/// </summary>
	protected override void DetachSink()
	{
		try 
		{
			// Unregisters the sink from the control's connection point.
			cookie.Disconnect();
		}
		catch (Exception) 
		{
		}
	}

	/// <summary>
	/// GetOcx returns the underlying COM object, and the cast fails if it does not implement
	/// _ftpneo. Either failure is swallowed, which leaves ocx null. Every later property or method
	/// call then throws InvalidActiveXStateException instead of this original error.
	/// </summary>
	protected override void AttachInterfaces()
	{
		try 
		{
			// This is the only assignment to ocx in the class.
			ocx = (CALNEZO._ftpneo)GetOcx();
		}
		catch (Exception) 
		{
		}
	}





	/// <summary>
	/// Each RaiseOn method passes the sender and argument object through unchanged. They are
	/// internal so that other code in this assembly can call them while forms can only subscribe.
	/// </summary>
	internal void RaiseOnTrace(object sender, __ftpneo_TraceEvent e)
	{
		// The null check skips the call when no handler is attached, because invoking a null
		// delegate would throw NullReferenceException.
		if (Trace != null) 
		{
			Trace(sender, e);
		}
	}

	internal void RaiseOnConnected(object sender, EventArgs e)
	{
		if (Connected != null) 
		{
			Connected(sender, e);
		}
	}

	internal void RaiseOnDisConnected(object sender, __ftpneo_DisConnectedEvent e)
	{
		if (DisConnected != null) 
		{
			DisConnected(sender, e);
		}
	}

	internal void RaiseOnCommandDone(object sender, __ftpneo_CommandDoneEvent e)
	{
		if (CommandDone != null) 
		{
			CommandDone(sender, e);
		}
	}

	internal void RaiseOnGetOpen(object sender, __ftpneo_GetOpenEvent e)
	{
		if (GetOpen != null) 
		{
			GetOpen(sender, e);
		}
	}

	internal void RaiseOnGetData(object sender, __ftpneo_GetDataEvent e)
	{
		if (GetData != null) 
		{
			GetData(sender, e);
		}
	}

	internal void RaiseOnGetClose(object sender, EventArgs e)
	{
		if (GetClose != null) 
		{
			GetClose(sender, e);
		}
	}

	internal void RaiseOnPutOpen(object sender, __ftpneo_PutOpenEvent e)
	{
		if (PutOpen != null) 
		{
			PutOpen(sender, e);
		}
	}

	internal void RaiseOnPutData(object sender, __ftpneo_PutDataEvent e)
	{
		if (PutData != null) 
		{
			PutData(sender, e);
		}
	}

	internal void RaiseOnPutClose(object sender, EventArgs e)
	{
		if (PutClose != null) 
		{
			PutClose(sender, e);
		}
	}

	internal void RaiseOnDirOpen(object sender, EventArgs e)
	{
		if (DirOpen != null) 
		{
			DirOpen(sender, e);
		}
	}

	internal void RaiseOnDirData(object sender, __ftpneo_DirDataEvent e)
	{
		if (DirData != null) 
		{
			DirData(sender, e);
		}
	}

	internal void RaiseOnDirClose(object sender, EventArgs e)
	{
		if (DirClose != null) 
		{
			DirClose(sender, e);
		}
	}

	internal void RaiseOnTransError(object sender, __ftpneo_TransErrorEvent e)
	{
		if (TransError != null) 
		{
			TransError(sender, e);
		}
	}

}


/// <summary>
/// Argument holders for the events follow. Each one exposes public mutable fields that the
/// constructor fills in parameter order, and none of them checks its values.
/// </summary>
public class __ftpneo_TraceEvent 
{
	public string msg;

	public __ftpneo_TraceEvent(string msg) 
	{
		this.msg = msg;
	}
}

/// <summary>
/// code is an int here, whereas CommandDoneEvent below stores its code as a short.
/// </summary>
public class __ftpneo_DisConnectedEvent 
{
	public int code;

	public string msg;

	public __ftpneo_DisConnectedEvent(int code, string msg) 
	{
		this.code = code;
		this.msg = msg;
	}
}

/// <summary>
/// Carries a status code, the command string and a message together in one object.
/// </summary>
public class __ftpneo_CommandDoneEvent 
{
	/// <summary>
	/// Declared as short, so a caller that compares it to an int is widened implicitly and nothing
	/// is lost.
	/// </summary>
	public short code;

	public string ftpCommand;

	public string msg;

	public __ftpneo_CommandDoneEvent(short code, string ftpCommand, string msg) 
	{
		this.code = code;
		this.ftpCommand = ftpCommand;
		this.msg = msg;
	}
}

public class __ftpneo_GetOpenEvent 
{
	public string saveFileName;

	public __ftpneo_GetOpenEvent(string saveFileName) 
	{
		this.saveFileName = saveFileName;
	}
}

/// <summary>
/// Holds the byte array passed in by reference. A handler that changes the array changes the same
/// buffer the caller passed in, because arrays are reference types.
/// </summary>
public class __ftpneo_GetDataEvent 
{
	/// <summary>
	/// May be null if the caller passes null, since the constructor does not check it.
	/// </summary>
	public byte[] data;

	public __ftpneo_GetDataEvent(byte[] data) 
	{
		this.data = data;
	}
}

public class __ftpneo_PutOpenEvent 
{
	public string loadFileName;

	public __ftpneo_PutOpenEvent(string loadFileName) 
	{
		this.loadFileName = loadFileName;
	}
}

public class __ftpneo_PutDataEvent 
{
	public byte[] data;

	public __ftpneo_PutDataEvent(byte[] data) 
	{
		this.data = data;
	}
}

/// <summary>
/// Pairs a numeric error code with a description and a location string, stored exactly as given.
/// </summary>
public class __ftpneo_TransErrorEvent 
{
	public int ecode;

	public string description;

	public string where;

	public __ftpneo_TransErrorEvent(int ecode, string description, string where) 
	{
		this.ecode = ecode;
		this.description = description;
		this.where = where;
	}
}






}
