/*
 * Wraps a native COM control as a managed class whose methods, properties and events all call into
 * the control through COM, with no managed code of their own. Most members take an int stream
 * number, which comes from FindFreeStream and is then passed to Connect, SendData, GetData,
 * Disconnect and DeallocateStream. The Appl-indexed properties take an application number instead.
 * The four events are tied to the control's _DBPQCtrlEvents source interface, and each delivers
 * one int to its handler through the sink helper.
 */
namespace QuavaZo {
    using System;
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;

    /// <summary>
    /// Names _DBPQCtrlEvents as the outgoing event interface. The string is a list of interface
    /// names, each ended by a null character, with a second null marking the end of the list.
    /// </summary>
    [ComSourceInterfaces("QuavaZo._DBPQCtrlEvents\0\0")]
    [Guid("4750C5E3-8C82-11D4-9E57-0050BF114807")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport]
    [TypeLibType(TypeLibTypeFlags.FCanCreate | TypeLibTypeFlags.FControl)]
    public class LANRAVIOCtrlClass : _DBPQCtrl, LANRAVIOCtrl, _DBPQCtrlEvents_Event {
        /// <summary>
        /// These extern events have no managed accessors. Subscribing goes through the runtime's
        /// COM event support, whose add_/remove_ pattern matches the event provider class in the
        /// same namespace.
        /// </summary>
        public virtual extern event _DBPQCtrlEvents_DataAvailEventHandler DataAvail;
        public virtual extern event _DBPQCtrlEvents_MonDataAvailEventHandler MonDataAvail;
        public virtual extern event _DBPQCtrlEvents_ConnectedEventHandler Connected;
        public virtual extern event _DBPQCtrlEvents_DisconnectedEventHandler Disconnected;
        /// <summary>
        /// PreserveSig makes the int the control's raw return value, passed through unchanged. A
        /// failure code is not turned into an exception, so the caller must check it. This holds
        /// for every int-returning member here.
        /// </summary>
        [DispId(7)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern int Init();

        /// <summary>
        /// Message is sent as a BSTR, and Length is a separate argument that this declaration does
        /// not derive from Message.Length. The caller supplies both and must keep them consistent.
        /// </summary>
        [DispId(8)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern int SendData(int Stream,
            [MarshalAs(UnmanagedType.BStr)] String Message, int Length);

        /// <summary>
        /// Takes no stream argument. The number it returns is what the stream-based members below
        /// expect as their first argument.
        /// </summary>
        [DispId(10)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern int FindFreeStream();

        [DispId(11)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern int Connect(int Stream);

        [DispId(12)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern int Disconnect(int Stream);

        /// <summary>
        /// Returns nothing, so the caller gets no status value back from this call.
        /// </summary>
        [DispId(13)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern void ReturntoNode(int Stream);

        /// <summary>
        /// get_Callsign and set_Callsign share DispId 25 and form one property indexed by Stream.
        /// COM tells the read from the write by the invoke kind, and p1 in the setter is the value
        /// being stored.
        /// </summary>
        [DispId(25)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern String get_Callsign(int Stream);

        [DispId(25)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        [SpecialName]
        public virtual extern void set_Callsign(int Stream,
            [MarshalAs(UnmanagedType.BStr)] String p1);

        [DispId(14)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern void SetFlags(int Stream, int Mask, int Flags);

        /// <summary>
        /// The marshaler turns the returned BSTR into a managed string and frees the native copy.
        /// The caller therefore owns nothing native after the call.
        /// </summary>
        [DispId(15)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern String GetMonFrame(int Stream);

        [DispId(16)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern String GetAndDecodeMonFrame(int Stream);

        [DispId(17)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern String GetData(int Stream);

        /// <summary>
        /// Same shape as SendData: a BSTR message plus a caller-supplied Length.
        /// </summary>
        [DispId(18)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern int SendRaw(int Stream,
            [MarshalAs(UnmanagedType.BStr)] String Msg, int Length);

        [DispId(19)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern int GetStreamPort(int Stream);

        [DispId(20)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern int GetStreamPaclen(int Stream);

        [DispId(21)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern int GetStreamType(int Stream);

        [DispId(22)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern int GetStreamMaxframe(int Stream);

        [DispId(23)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern int GetStreamL4Window(int Stream);

        /// <summary>
        /// Called with the number obtained from FindFreeStream once a stream is finished with. The
        /// int result is a raw status, as PreserveSig implies.
        /// </summary>
        [DispId(26)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern int DeallocateStream(int Stream);

        [DispId(27)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern String GetAndDecodeAGWFrame(int Stream);

        [DispId(28)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern int GetMonCount(int Streeam);

        [DispId(29)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern int GetRXCount(int Stream);

        [DispId(30)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern int GetTXCount(int Stream);

        [DispId(31)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern String GetVersion();

        /// <summary>
        /// Stamp and Count are passed by reference, so the control can overwrite the caller's
        /// variables alongside returning the frame string. C# requires both to be assigned before
        /// the call.
        /// </summary>
        [DispId(32)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern String GetMonFrameAndTimeStamp(int Stream, ref int Stamp,
            ref int Count);

        /// <summary>
        /// Takes the frame as a BSTR and a stamp by value. FrameControl is by reference, so the
        /// control can write a value back into it.
        /// </summary>
        [DispId(33)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern String DecodeFrameAGW([MarshalAs(UnmanagedType.BStr)] String Buffer,
            int Stamp, ref int FrameControl);

        /// <summary>
        /// Same as DecodeFrameAGW without the FrameControl output.
        /// </summary>
        [DispId(34)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern String DecodeFrame([MarshalAs(UnmanagedType.BStr)] String Buffer,
            int Stamp);

        /// <summary>
        /// ApplCall, ApplAlias and ApplQual are indexed by Appl rather than by Stream. The first
        /// two carry strings, and ApplQual carries an int.
        /// </summary>
        [DispId(36)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern String get_ApplCall(int Appl);

        [DispId(36)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        [SpecialName]
        public virtual extern void set_ApplCall(int Appl,
            [MarshalAs(UnmanagedType.BStr)] String p1);

        [DispId(37)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern String get_ApplAlias(int Appl);

        [DispId(37)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        [SpecialName]
        public virtual extern void set_ApplAlias(int Appl,
            [MarshalAs(UnmanagedType.BStr)] String p1);

        [DispId(38)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        [SpecialName]
        public virtual extern int get_ApplQual(int Appl);

        [DispId(38)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        [SpecialName]
        public virtual extern void set_ApplQual(int Appl, int p1);

        /// <summary>
        /// Takes no arguments and returns nothing, so a caller learns nothing back from it.
        /// </summary>
        [DispId(-552)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [PreserveSig]
        public virtual extern void AboutBox();
    }
}
