/*
 * Declares the managed view of an ActiveX control that is reached through late-bound COM dispatch.
 * _DBPQCtrl lists the calls a host makes on the control, _DBPQCtrlEvents lists the four callbacks
 * the control raises, and the four delegates give those callbacks .NET signatures. Most calls and
 * every event carry an int Stream argument, so a host passes one stream number through its calls
 * and matches incoming events by that same number. Strings cross the boundary as BSTR, and the
 * CS1591 warning for missing XML docs on these public members is turned off for the whole file.
 */
#pragma warning disable CS1591

namespace QuavaZo
{
    /// <summary>
    /// ComImport means nothing here is implemented in managed code. The runtime binds the interface
    /// to the COM interface with this GUID, so the GUID must match what the control registers.
    /// Interface type 2 is InterfaceIsIDispatch, the same kind the events interface names
    /// explicitly, so every call goes through IDispatch::Invoke.
    /// </summary>
    [global::System.Runtime.InteropServices.ComImport()]
    [global::System.Runtime.InteropServices.TypeLibTypeAttribute((short)0x10)]
    [global::System.Runtime.InteropServices.InterfaceTypeAttribute((short)2)]
    [global::System.Runtime.InteropServices.GuidAttribute("4750C5E1-8C82-11D4-9E57-0050BF114807")]
    public interface _DBPQCtrl
    {
        /// <summary>
        /// Dispatch calls are bound by DispId, not by name or declaration order. Reordering members
        /// is harmless, but changing an id sends the call to a different member of the control.
        /// </summary>
        [global::System.Runtime.InteropServices.DispIdAttribute(7)]
        int Init();
        [global::System.Runtime.InteropServices.DispIdAttribute(8)]
        int SendData(int Stream, [global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string Message, int Length);
        [global::System.Runtime.InteropServices.DispIdAttribute(10)]
        int FindFreeStream();
        [global::System.Runtime.InteropServices.DispIdAttribute(11)]
        int Connect(int Stream);
        [global::System.Runtime.InteropServices.DispIdAttribute(12)]
        int Disconnect(int Stream);
        [global::System.Runtime.InteropServices.DispIdAttribute(13)]
        void ReturntoNode(int Stream);
        /// <summary>
        /// The getter and setter share DispId 25 and take Stream as an index, so together they act
        /// as one per-stream property. A new read/write pair must likewise keep both halves on a
        /// single id.
        /// </summary>
        [global::System.Runtime.InteropServices.DispIdAttribute(25)]
        [return: global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        string get_Callsign(int Stream);
        [global::System.Runtime.InteropServices.DispIdAttribute(25)]
        void set_Callsign(int Stream, [global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string p1);

        /// <summary>
        /// Mask and Flags are passed through unchanged as two separate ints. How the control
        /// combines them is decided inside the control, not here.
        /// </summary>
        [global::System.Runtime.InteropServices.DispIdAttribute(14)]
        void SetFlags(int Stream, int Mask, int Flags);
        [global::System.Runtime.InteropServices.DispIdAttribute(15)]
        [return: global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        string GetMonFrame(int Stream);
        [global::System.Runtime.InteropServices.DispIdAttribute(16)]
        [return: global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        string GetAndDecodeMonFrame(int Stream);
        [global::System.Runtime.InteropServices.DispIdAttribute(17)]
        [return: global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        string GetData(int Stream);
        [global::System.Runtime.InteropServices.DispIdAttribute(18)]
        int SendRaw(int Stream, [global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string Msg, int Length);
        [global::System.Runtime.InteropServices.DispIdAttribute(19)]
        int GetStreamPort(int Stream);
        [global::System.Runtime.InteropServices.DispIdAttribute(20)]
        int GetStreamPaclen(int Stream);
        [global::System.Runtime.InteropServices.DispIdAttribute(21)]
        int GetStreamType(int Stream);
        [global::System.Runtime.InteropServices.DispIdAttribute(22)]
        int GetStreamMaxframe(int Stream);
        [global::System.Runtime.InteropServices.DispIdAttribute(23)]
        int GetStreamL4Window(int Stream);
        [global::System.Runtime.InteropServices.DispIdAttribute(26)]
        int DeallocateStream(int Stream);
        [global::System.Runtime.InteropServices.DispIdAttribute(27)]
        [return: global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        string GetAndDecodeAGWFrame(int Stream);
        [global::System.Runtime.InteropServices.DispIdAttribute(28)]
        int GetMonCount(int Streeam);
        [global::System.Runtime.InteropServices.DispIdAttribute(29)]
        int GetRXCount(int Stream);
        [global::System.Runtime.InteropServices.DispIdAttribute(30)]
        int GetTXCount(int Stream);
        [global::System.Runtime.InteropServices.DispIdAttribute(31)]
        [return: global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        string GetVersion();
        /// <summary>
        /// Stamp and Count are by-reference, so the control can write values back into the caller's
        /// variables alongside the returned string. Pass locals whose values are read after the
        /// call returns.
        /// </summary>
        [global::System.Runtime.InteropServices.DispIdAttribute(32)]
        [return: global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        string GetMonFrameAndTimeStamp(int Stream, ref int Stamp, ref int Count);
        /// <summary>
        /// FrameControl is in/out like the stamp arguments above, so the caller's variable can hold
        /// a value set by the control once the decode returns.
        /// </summary>
        [global::System.Runtime.InteropServices.DispIdAttribute(33)]
        [return: global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        string DecodeFrameAGW([global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string Buffer, int Stamp, ref int FrameControl);
        [global::System.Runtime.InteropServices.DispIdAttribute(34)]
        [return: global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        string DecodeFrame([global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string Buffer, int Stamp);
        /// <summary>
        /// The ApplCall, ApplAlias and ApplQual pairs are indexed by Appl rather than by Stream.
        /// Each get/set pair shares one DispId (36, 37 and 38) in the same way the Callsign pair
        /// does.
        /// </summary>
        [global::System.Runtime.InteropServices.DispIdAttribute(36)]
        [return: global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        string get_ApplCall(int Appl);
        [global::System.Runtime.InteropServices.DispIdAttribute(36)]
        void set_ApplCall(int Appl, [global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string p1);
        [global::System.Runtime.InteropServices.DispIdAttribute(37)]
        [return: global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        string get_ApplAlias(int Appl);
        [global::System.Runtime.InteropServices.DispIdAttribute(37)]
        void set_ApplAlias(int Appl, [global::System.Runtime.InteropServices.MarshalAsAttribute(global::System.Runtime.InteropServices.UnmanagedType.BStr)] string p1);
        [global::System.Runtime.InteropServices.DispIdAttribute(38)]
        int get_ApplQual(int Appl);
        [global::System.Runtime.InteropServices.DispIdAttribute(38)]
        void set_ApplQual(int Appl, int p1);
        /// <summary>
        /// -552 is the standard OLE dispatch id for an ActiveX control's About box, so this call is
        /// bound by that well-known id rather than by a control-specific one.
        /// </summary>
        [global::System.Runtime.InteropServices.DispIdAttribute(-552)]
        void AboutBox();
    }

    /// <summary>
    /// Source dispinterface for the control's events. A sink that implements it is called by the
    /// control through DispIds 1 to 4, and each event passes only the int stream number.
    /// </summary>
    [global::System.Runtime.InteropServices.ComImport()]
    [global::System.Runtime.InteropServices.InterfaceTypeAttribute(global::System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)]
    [global::System.Runtime.InteropServices.GuidAttribute("4750C5E2-8C82-11D4-9E57-0050BF114807")]
    public interface _DBPQCtrlEvents
    {

        
        #region Methods

        [global::System.Runtime.InteropServices.DispIdAttribute(1)]
        void DataAvail(int Stream);

        [global::System.Runtime.InteropServices.DispIdAttribute(2)]
        void MonDataAvail(int Stream);

        [global::System.Runtime.InteropServices.DispIdAttribute(3)]
        void Connected(int Stream);

        [global::System.Runtime.InteropServices.DispIdAttribute(4)]
        void Disconnected(int Stream);

        #endregion
    }

    /// <summary>
    /// Each delegate's signature matches the event method with the same name in _DBPQCtrlEvents.
    /// ComVisible(false) keeps these delegates out of any type library exported from the assembly.
    /// </summary>
    [global::System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DBPQCtrlEvents_ConnectedEventHandler(int Stream);
    [global::System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DBPQCtrlEvents_DataAvailEventHandler(int Stream);
    [global::System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DBPQCtrlEvents_DisconnectedEventHandler(int Stream);
    [global::System.Runtime.InteropServices.ComVisible(false)]
    public delegate void _DBPQCtrlEvents_MonDataAvailEventHandler(int Stream);
}
