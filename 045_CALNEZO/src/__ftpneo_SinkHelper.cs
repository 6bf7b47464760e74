/*
 * Adapts calls on the __ftpneo interface into .NET delegate invocations: each interface method
 * checks its matching public delegate field and, if one is set, calls it with the same arguments.
 * The fields are the only state, and nothing in this class assigns them except the constructor,
 * which clears them all. Whoever holds the instance must set a field before the matching callback
 * arrives. Until then that callback does nothing.
 */
namespace CALNEZO
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// ClassInterfaceType.None exposes no generated class interface, so outside callers reach this
    /// object only through the __ftpneo interface it implements.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class __ftpneo_SinkHelper : __ftpneo
    {
        /// <summary>
        /// One handler per callback, public so the owner can assign or clear it directly. A null
        /// field makes the matching method a silent no-op.
        /// </summary>
        public __ftpneo_TraceEventHandler m_TraceDelegate;
        public __ftpneo_ConnectedEventHandler m_ConnectedDelegate;
        public __ftpneo_DisConnectedEventHandler m_DisConnectedDelegate;
        public __ftpneo_CommandDoneEventHandler m_CommandDoneDelegate;
        public __ftpneo_GetOpenEventHandler m_GetOpenDelegate;
        public __ftpneo_GetDataEventHandler m_GetDataDelegate;
        public __ftpneo_GetCloseEventHandler m_GetCloseDelegate;
        public __ftpneo_PutOpenEventHandler m_PutOpenDelegate;
        public __ftpneo_PutDataEventHandler m_PutDataDelegate;
        public __ftpneo_PutCloseEventHandler m_PutCloseDelegate;
        public __ftpneo_DirOpenEventHandler m_DirOpenDelegate;
        public __ftpneo_DirDataEventHandler m_DirDataDelegate;
        public __ftpneo_DirCloseEventHandler m_DirCloseDelegate;
        public __ftpneo_TransErrorEventHandler m_TransErrorDelegate;
        /// <summary>
        /// An int held alongside the handlers; the shown code only sets it, to zero, in the
        /// constructor.
        /// </summary>
        public int m_dwCookie;

        /// <summary>
        /// Every forwarding method follows this pattern: the null test keeps an unassigned handler
        /// from causing a NullReferenceException when the callback fires.
        /// </summary>
        public void Trace(string message)
        {
            if (this.m_TraceDelegate != null)
            {
                this.m_TraceDelegate(message);
            }
        }

        public void Connected()
        {
            if (this.m_ConnectedDelegate != null)
            {
                this.m_ConnectedDelegate();
            }
        }

        /// <summary>
        /// The code and message reach the handler unchanged; no checking or mapping happens here.
        /// </summary>
        public void DisConnected(int code, string message)
        {
            if (this.m_DisConnectedDelegate != null)
            {
                this.m_DisConnectedDelegate(code, message);
            }
        }

        public void CommandDone(short code, string command, string reply)
        {
            if (this.m_CommandDoneDelegate != null)
            {
                this.m_CommandDoneDelegate(code, command, reply);
            }
        }

        public void GetOpen(string fileName)
        {
            if (this.m_GetOpenDelegate != null)
            {
                this.m_GetOpenDelegate(fileName);
            }
        }

        /// <summary>
        /// Passed by ref, so if the handler assigns a different array, the caller of GetData sees
        /// that new reference after the call returns.
        /// </summary>
        public void GetData(ref byte[] data)
        {
            if (this.m_GetDataDelegate != null)
            {
                this.m_GetDataDelegate(ref data);
            }
        }

        public void GetClose()
        {
            if (this.m_GetCloseDelegate != null)
            {
                this.m_GetCloseDelegate();
            }
        }

        public void PutOpen(string fileName)
        {
            if (this.m_PutOpenDelegate != null)
            {
                this.m_PutOpenDelegate(fileName);
            }
        }

        /// <summary>
        /// Same ref behaviour as GetData: a handler may replace the outgoing array, and the caller
        /// receives the replacement.
        /// </summary>
        public void PutData(ref byte[] data)
        {
            if (this.m_PutDataDelegate != null)
            {
                this.m_PutDataDelegate(ref data);
            }
        }

        public void PutClose()
        {
            if (this.m_PutCloseDelegate != null)
            {
                this.m_PutCloseDelegate();
            }
        }

        public void DirOpen()
        {
            if (this.m_DirOpenDelegate != null)
            {
                this.m_DirOpenDelegate();
            }
        }

        /// <summary>
        /// By ref, so a handler can rewrite the listing line it is given and the change flows back
        /// to the caller.
        /// </summary>
        public void DirData(ref string line)
        {
            if (this.m_DirDataDelegate != null)
            {
                this.m_DirDataDelegate(ref line);
            }
        }

        public void DirClose()
        {
            if (this.m_DirCloseDelegate != null)
            {
                this.m_DirCloseDelegate();
            }
        }

        public void TransError(int code, string message, string detail)
        {
            if (this.m_TransErrorDelegate != null)
            {
                this.m_TransErrorDelegate(code, message, detail);
            }
        }

        /// <summary>
        /// Internal, so only this assembly can create the helper. It starts with no handlers and
        /// the int at zero, so every callback is ignored until a field is set.
        /// </summary>
        internal __ftpneo_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_TraceDelegate = null;
            this.m_ConnectedDelegate = null;
            this.m_DisConnectedDelegate = null;
            this.m_CommandDoneDelegate = null;
            this.m_GetOpenDelegate = null;
            this.m_GetDataDelegate = null;
            this.m_GetCloseDelegate = null;
            this.m_PutOpenDelegate = null;
            this.m_PutDataDelegate = null;
            this.m_PutCloseDelegate = null;
            this.m_DirOpenDelegate = null;
            this.m_DirDataDelegate = null;
            this.m_DirCloseDelegate = null;
            this.m_TransErrorDelegate = null;
        }
    }
}
