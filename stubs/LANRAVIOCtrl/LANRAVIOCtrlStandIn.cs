// Replacement for the LANRAVIO node's ActiveX control: a small working stand-in, not the real library.
// It keeps streams, callsigns and queued data in memory; the node echoes back what a connected
// stream sends. Its events reach the caller's handlers through the QuavaZo event provider, which
// advises its sinks on this object's connection point.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using QuavaZo;

namespace LANRAVIOStandIn {
    public class LANRAVIOCtrlStandIn : LANRAVIOCtrl, IConnectionPointContainer, IConnectionPoint {
        private class StreamState {
            public string strCallsign = "";
            public bool blnConnected;
            public Queue<string> queData = new Queue<string>();
        }

        private const int intMaxStreams = 64;
        private readonly Dictionary<int, StreamState> dicStreams = new Dictionary<int, StreamState>();
        private readonly Dictionary<int, _DBPQCtrlEvents> dicSinks = new Dictionary<int, _DBPQCtrlEvents>();
        private int intLastCookie;
        private _DBPQCtrlEvents_Event objProvider;

        // --- _DBPQCtrl: the calls a program makes ---
        public int Init() { return 0; }

        // Lowest stream not in use, now allocated; 0 when all are taken.
        public int FindFreeStream() {
            for (int intStream = 1; intStream <= intMaxStreams; intStream++) {
                if (!dicStreams.ContainsKey(intStream)) { dicStreams[intStream] = new StreamState(); return intStream; }
            }
            return 0;
        }

        public int DeallocateStream(int Stream) { return dicStreams.Remove(Stream) ? 0 : 1; }

        public string get_Callsign(int Stream) { return GetStream(Stream).strCallsign; }
        public void set_Callsign(int Stream, string p1) { GetStream(Stream).strCallsign = p1; }

        // Connects the stream to the node, which greets it.
        public int Connect(int Stream) {
            StreamState objStream = GetStream(Stream);
            if (objStream.blnConnected) return 1;
            objStream.blnConnected = true;
            RaiseEvent(objSink => objSink.Connected(Stream));
            QueueText(Stream, "Connected to stand-in node as " + objStream.strCallsign + "\r");
            return 0;
        }

        public int Disconnect(int Stream) {
            StreamState objStream = GetStream(Stream);
            if (!objStream.blnConnected) return 1;
            objStream.blnConnected = false;
            RaiseEvent(objSink => objSink.Disconnected(Stream));
            return 0;
        }

        // The node echoes the first Length characters back on the same stream.
        public int SendData(int Stream, string Message, int Length) {
            if (!GetStream(Stream).blnConnected) return 1;
            QueueText(Stream, Message.Substring(0, Math.Min(Length, Message.Length)));
            return 0;
        }

        public int SendRaw(int Stream, string Msg, int Length) { return SendData(Stream, Msg, Length); }

        // The oldest queued text, or "" when none is waiting.
        public string GetData(int Stream) {
            Queue<string> queData = GetStream(Stream).queData;
            return queData.Count > 0 ? queData.Dequeue() : "";
        }

        public int GetRXCount(int Stream) { return GetStream(Stream).queData.Count; }
        public string GetVersion() { return "LANRAVIO stand-in"; }

        // --- _DBPQCtrl: members no caller here uses; they answer with nothing ---
        public void ReturntoNode(int Stream) { }
        public void SetFlags(int Stream, int Mask, int Flags) { }
        public string GetMonFrame(int Stream) { return ""; }
        public string GetAndDecodeMonFrame(int Stream) { return ""; }
        public int GetStreamPort(int Stream) { return 0; }
        public int GetStreamPaclen(int Stream) { return 0; }
        public int GetStreamType(int Stream) { return 0; }
        public int GetStreamMaxframe(int Stream) { return 0; }
        public int GetStreamL4Window(int Stream) { return 0; }
        public string GetAndDecodeAGWFrame(int Stream) { return ""; }
        public int GetMonCount(int Streeam) { return 0; }
        public int GetTXCount(int Stream) { return 0; }
        public string GetMonFrameAndTimeStamp(int Stream, ref int Stamp, ref int Count) { return ""; }
        public string DecodeFrameAGW(string Buffer, int Stamp, ref int FrameControl) { return ""; }
        public string DecodeFrame(string Buffer, int Stamp) { return ""; }
        public string get_ApplCall(int Appl) { return ""; }
        public void set_ApplCall(int Appl, string p1) { }
        public string get_ApplAlias(int Appl) { return ""; }
        public void set_ApplAlias(int Appl, string p1) { }
        public int get_ApplQual(int Appl) { return 0; }
        public void set_ApplQual(int Appl, int p1) { }
        public void AboutBox() { }

        // --- Events: as the runtime does for a COM control, the provider named by the event
        // interface's ComEventInterface attribute is made once, given this control, and adds
        // and removes each handler ---
        private _DBPQCtrlEvents_Event Provider {
            get {
                if (objProvider == null) {
                    ComEventInterfaceAttribute objAttr = (ComEventInterfaceAttribute)Attribute.GetCustomAttribute(typeof(_DBPQCtrlEvents_Event), typeof(ComEventInterfaceAttribute));
                    objProvider = (_DBPQCtrlEvents_Event)Activator.CreateInstance(objAttr.EventProvider, this);
                }
                return objProvider;
            }
        }

        public event _DBPQCtrlEvents_DataAvailEventHandler DataAvail { add { Provider.DataAvail += value; } remove { Provider.DataAvail -= value; } }
        public event _DBPQCtrlEvents_MonDataAvailEventHandler MonDataAvail { add { Provider.MonDataAvail += value; } remove { Provider.MonDataAvail -= value; } }
        public event _DBPQCtrlEvents_ConnectedEventHandler Connected { add { Provider.Connected += value; } remove { Provider.Connected -= value; } }
        public event _DBPQCtrlEvents_DisconnectedEventHandler Disconnected { add { Provider.Disconnected += value; } remove { Provider.Disconnected -= value; } }

        // --- Connection point container with its one connection point, for _DBPQCtrlEvents ---
        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP) {
            if (riid != typeof(_DBPQCtrlEvents).GUID) throw new COMException("No connection point for " + riid, unchecked((int)0x80040200));
            ppCP = this;
        }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) { ppEnum = null; }
        public void GetConnectionInterface(out Guid pIID) { pIID = typeof(_DBPQCtrlEvents).GUID; }
        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) { ppCPC = this; }
        public void EnumConnections(out IEnumConnections ppEnum) { ppEnum = null; }

        public void Advise(object pUnkSink, out int pdwCookie) {
            lock (dicSinks) { pdwCookie = ++intLastCookie; dicSinks[pdwCookie] = (_DBPQCtrlEvents)pUnkSink; }
        }

        public void Unadvise(int dwCookie) {
            lock (dicSinks) { dicSinks.Remove(dwCookie); }
        }

        // --- Helpers ---
        private StreamState GetStream(int intStream) {
            StreamState objStream;
            if (!dicStreams.TryGetValue(intStream, out objStream)) throw new ArgumentException("Stream " + intStream + " is not allocated");
            return objStream;
        }

        private void QueueText(int intStream, string strText) {
            GetStream(intStream).queData.Enqueue(strText);
            RaiseEvent(objSink => objSink.DataAvail(intStream));
        }

        // Calls every advised sink; each forwards only the event its handler was added for.
        private void RaiseEvent(Action<_DBPQCtrlEvents> objCall) {
            List<_DBPQCtrlEvents> lstSinks;
            lock (dicSinks) { lstSinks = new List<_DBPQCtrlEvents>(dicSinks.Values); }
            foreach (_DBPQCtrlEvents objSink in lstSinks) objCall(objSink);
        }
    }
}
