namespace AxCALNEZO {
  using System;
  using System.ComponentModel.Design;
  using System.ComponentModel.Design.Serialization;
  using System.Windows.Forms;

  /// <summary>
  /// Each callback of the CALNEZO.__ftpneo interface is wrapped in an event-args object and
  /// forwarded to the matching RaiseOn method of the owning Axftpneo, which is passed as the
  /// sender. ClassInterfaceType.None keeps COM from generating a class interface, so only the
  /// implemented interface is exposed.
  /// </summary>
  [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
  public class AxftpneoEventMulticaster : CALNEZO.__ftpneo {

    /// <summary>
    /// Set once by the constructor and dereferenced by every callback, so a null parent throws on
    /// the first callback rather than at construction.
    /// </summary>
    private Axftpneo parent;

    public AxftpneoEventMulticaster(Axftpneo parent) {
      this.parent = parent;
    }

    public virtual void Trace(string msg) {
      __ftpneo_TraceEvent e = new __ftpneo_TraceEvent(msg);
      parent.RaiseOnTrace(parent, e);      
    }

    public virtual void Connected() {
      System.EventArgs e = new System.EventArgs();
      parent.RaiseOnConnected(parent, e);      
    }

    public virtual void DisConnected(int code, string msg) {
      __ftpneo_DisConnectedEvent e = new __ftpneo_DisConnectedEvent(code, msg);
      parent.RaiseOnDisConnected(parent, e);      
    }

    public virtual void CommandDone(short code, string ftpCommand, string msg) {
      __ftpneo_CommandDoneEvent e = new __ftpneo_CommandDoneEvent(code, ftpCommand, msg);
      parent.RaiseOnCommandDone(parent, e);      
    }

    public virtual void GetOpen(string saveFileName) {
      __ftpneo_GetOpenEvent e = new __ftpneo_GetOpenEvent(saveFileName);
      parent.RaiseOnGetOpen(parent, e);      
    }

    public virtual void GetData(ref byte[] data) {
      // Handlers receive the buffer through e.data, and the value left there after they run is
      // written back to the ref parameter. A handler that assigns a new array therefore changes
      // what the caller sees.
      __ftpneo_GetDataEvent e = new __ftpneo_GetDataEvent(data);
      parent.RaiseOnGetData(parent, e);      
      // Without this copy-back, a handler's replacement of e.data would be lost.
      data = e.data;
    }

    public virtual void GetClose() {
      System.EventArgs e = new System.EventArgs();
      parent.RaiseOnGetClose(parent, e);      
    }

    public virtual void PutOpen(string loadFileName) {
      __ftpneo_PutOpenEvent e = new __ftpneo_PutOpenEvent(loadFileName);
      parent.RaiseOnPutOpen(parent, e);      
    }

    public virtual void PutData(ref byte[] data) {
      // Works like GetData: whatever array the handlers leave in e.data goes back to the caller
      // through the ref parameter.
      __ftpneo_PutDataEvent e = new __ftpneo_PutDataEvent(data);
      parent.RaiseOnPutData(parent, e);      
      data = e.data;
    }

    public virtual void PutClose() {
      System.EventArgs e = new System.EventArgs();
      parent.RaiseOnPutClose(parent, e);      
    }

    public virtual void DirOpen() {
      System.EventArgs e = new System.EventArgs();
      parent.RaiseOnDirOpen(parent, e);      
    }

    public virtual void DirData(ref string data) {
      // The listing text follows the same copy-back as the byte callbacks, so handlers can rewrite
      // the string before it returns to the caller.
      __ftpneo_DirDataEvent e = new __ftpneo_DirDataEvent(data);
      parent.RaiseOnDirData(parent, e);      
      data = e.data;
    }

    public virtual void DirClose() {
      System.EventArgs e = new System.EventArgs();
      parent.RaiseOnDirClose(parent, e);      
    }

    public virtual void TransError(int ecode, string description, string where) {
      // The error code, description and location pass through unchanged, and nothing is thrown
      // here.
      __ftpneo_TransErrorEvent e = new __ftpneo_TransErrorEvent(ecode, description, where);
      parent.RaiseOnTransError(parent, e);      
    }

  }

  /// <summary>
  /// These handler types serve the events that carry data; the callbacks without data build a plain
  /// EventArgs instead.
  /// </summary>
  public delegate void __ftpneo_TraceEventHandler(object sender, __ftpneo_TraceEvent e);
  public delegate void __ftpneo_CommandDoneEventHandler(System.Object sender, __ftpneo_CommandDoneEvent e);
  public delegate void __ftpneo_GetOpenEventHandler(System.Object sender, __ftpneo_GetOpenEvent e);
  public delegate void __ftpneo_PutOpenEventHandler(System.Object sender, __ftpneo_PutOpenEvent e);
  public delegate void __ftpneo_PutDataEventHandler(System.Object sender, __ftpneo_PutDataEvent e);
  public delegate void __ftpneo_GetDataEventHandler(System.Object sender, __ftpneo_GetDataEvent e);
  public delegate void __ftpneo_DisConnectedEventHandler(System.Object sender, __ftpneo_DisConnectedEvent e);
  public delegate void __ftpneo_TransErrorEventHandler(System.Object sender, __ftpneo_TransErrorEvent e);
  public delegate void __ftpneo_DirDataEventHandler(System.Object sender, __ftpneo_DirDataEvent e);
}
