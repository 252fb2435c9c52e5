namespace QuavaZo {
    using System.Runtime.InteropServices;

    /// <summary>
    /// The control's four events as managed events. The runtime makes the provider named here,
    /// handing it the control, when a handler is first added through this interface.
    /// </summary>
    [ComEventInterface(typeof(_DBPQCtrlEvents), typeof(_DBPQCtrlEvents_EventProvider))]
    [ComVisible(false)]
    public interface _DBPQCtrlEvents_Event {
        event _DBPQCtrlEvents_DataAvailEventHandler DataAvail;
        event _DBPQCtrlEvents_MonDataAvailEventHandler MonDataAvail;
        event _DBPQCtrlEvents_ConnectedEventHandler Connected;
        event _DBPQCtrlEvents_DisconnectedEventHandler Disconnected;
    }

    /// <summary>
    /// The control's coclass interface: its methods and its events in one type.
    /// </summary>
    [ComImport]
    [Guid("4750C5E1-8C82-11D4-9E57-0050BF114807")]
    [CoClass(typeof(LANRAVIOCtrlClass))]
    public interface LANRAVIOCtrl : _DBPQCtrl, _DBPQCtrlEvents_Event {
    }

    // The provider's add_/remove_ methods, reached through the event interface.
    internal sealed partial class _DBPQCtrlEvents_EventProvider {
        event _DBPQCtrlEvents_DataAvailEventHandler _DBPQCtrlEvents_Event.DataAvail { add { add_DataAvail(value); } remove { remove_DataAvail(value); } }
        event _DBPQCtrlEvents_MonDataAvailEventHandler _DBPQCtrlEvents_Event.MonDataAvail { add { add_MonDataAvail(value); } remove { remove_MonDataAvail(value); } }
        event _DBPQCtrlEvents_ConnectedEventHandler _DBPQCtrlEvents_Event.Connected { add { add_Connected(value); } remove { remove_Connected(value); } }
        event _DBPQCtrlEvents_DisconnectedEventHandler _DBPQCtrlEvents_Event.Disconnected { add { add_Disconnected(value); } remove { remove_Disconnected(value); } }
    }
}
