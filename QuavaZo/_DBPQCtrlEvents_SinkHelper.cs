/*
 * Receives the control's event callbacks as the object advised on the connection point, and
 * forwards each one to its stored delegate. The event provider fills exactly one delegate field
 * per sink, so the other three callbacks do nothing.
 */
namespace QuavaZo {
    using System.Runtime.InteropServices;

    /// <summary>
    /// Hidden from type-library browsers. With no class interface, COM sees only _DBPQCtrlEvents on
    /// this object.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ClassInterface(ClassInterfaceType.None)]
    public sealed class _DBPQCtrlEvents_SinkHelper : _DBPQCtrlEvents {
        public _DBPQCtrlEvents_DataAvailEventHandler m_DataAvailDelegate;
        public _DBPQCtrlEvents_MonDataAvailEventHandler m_MonDataAvailDelegate;
        public _DBPQCtrlEvents_ConnectedEventHandler m_ConnectedDelegate;
        public _DBPQCtrlEvents_DisconnectedEventHandler m_DisconnectedDelegate;
        /// <summary>
        /// Zero until the provider stores the cookie returned by Advise. The provider's remove_
        /// passes it to Unadvise.
        /// </summary>
        public int m_dwCookie;

        /// <summary>
        /// A null delegate means this sink belongs to another event kind, so the callback is
        /// ignored.
        /// </summary>
        public void DataAvail(int a) {
            if (this.m_DataAvailDelegate != null) {
                this.m_DataAvailDelegate(a);
                return;
            }
        }

        public void MonDataAvail(int a) {
            if (this.m_MonDataAvailDelegate != null) {
                this.m_MonDataAvailDelegate(a);
                return;
            }
        }

        public void Connected(int a) {
            if (this.m_ConnectedDelegate != null) {
                this.m_ConnectedDelegate(a);
                return;
            }
        }

        public void Disconnected(int a) {
            if (this.m_DisconnectedDelegate != null) {
                this.m_DisconnectedDelegate(a);
                return;
            }
        }

        /// <summary>
        /// Internal, so only code in this assembly, such as the event provider, can create sinks.
        /// </summary>
        internal _DBPQCtrlEvents_SinkHelper() {
            m_dwCookie = 0;
            this.m_DataAvailDelegate = null;
            this.m_MonDataAvailDelegate = null;
            this.m_ConnectedDelegate = null;
            this.m_DisconnectedDelegate = null;
        }
    }
}
