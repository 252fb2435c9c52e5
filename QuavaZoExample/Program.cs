// Example: drives the LANRAVIO control through the QuavaZo interfaces and receives its events.
// Here the control is the in-memory stand-in (stubs/LANRAVIOCtrl); with the real control
// installed on Windows, "new LANRAVIOCtrl()" would make it instead.
using System;
using QuavaZo;
using LANRAVIOStandIn;

namespace QuavaZoExample {
    /// <summary>
    /// Puts one stream through its whole life and prints each call's result. The steps are: Init,
    /// allocate a free stream, set its callsign and read it back, connect, drain the received
    /// queue, send a line, drain again, disconnect, and free the stream. The three handlers are
    /// added through the control's event members before any call, so the events they print appear
    /// among the call results as the control raises them. The handlers are removed after the stream
    /// is freed.
    /// </summary>
    internal static class Program {
        private static void Main() {
            LANRAVIOCtrl objCtrl = new LANRAVIOCtrlStandIn();
            _DBPQCtrlEvents_ConnectedEventHandler objConnected = intEventStream => Console.WriteLine("  event Connected(" + intEventStream + ")");
            _DBPQCtrlEvents_DataAvailEventHandler objDataAvail = intEventStream => Console.WriteLine("  event DataAvail(" + intEventStream + ")");
            _DBPQCtrlEvents_DisconnectedEventHandler objDisconnected = intEventStream => Console.WriteLine("  event Disconnected(" + intEventStream + ")");
            objCtrl.Connected += objConnected;
            objCtrl.DataAvail += objDataAvail;
            objCtrl.Disconnected += objDisconnected;

            Console.WriteLine("Init() = " + objCtrl.Init());
            Console.WriteLine("GetVersion() = " + objCtrl.GetVersion());
            // FindFreeStream also allocates the stream, so on a new control this is 1; a result of
            // 0 means none was free, and the calls below would throw because stream 0 is never
            // allocated.
            int intStream = objCtrl.FindFreeStream();
            Console.WriteLine("FindFreeStream() = " + intStream);
            objCtrl.set_Callsign(intStream, "N0CALL-1");
            Console.WriteLine("get_Callsign(" + intStream + ") = " + objCtrl.get_Callsign(intStream));
            // Connect raises Connected, then queues its greeting and raises DataAvail, so both
            // events print before this result line.
            Console.WriteLine("Connect(" + intStream + ") = " + objCtrl.Connect(intStream));
            ReadAll(objCtrl, intStream);
            string strMessage = "Hello node\r";
            // Length is 11, so the whole message, \r included, is queued back as one text.
            Console.WriteLine("SendData(" + intStream + ", \"Hello node\\r\", " + strMessage.Length + ") = " + objCtrl.SendData(intStream, strMessage, strMessage.Length));
            ReadAll(objCtrl, intStream);
            Console.WriteLine("Disconnect(" + intStream + ") = " + objCtrl.Disconnect(intStream));
            Console.WriteLine("DeallocateStream(" + intStream + ") = " + objCtrl.DeallocateStream(intStream));

            objCtrl.Connected -= objConnected;
            objCtrl.DataAvail -= objDataAvail;
            objCtrl.Disconnected -= objDisconnected;
        }

        // Reads every queued text of the stream.
        private static void ReadAll(LANRAVIOCtrl objCtrl, int intStream) {
            // GetData returns "" both for an empty queue and for a queued empty text, so the
            // count, not the text, ends the loop.
            while (objCtrl.GetRXCount(intStream) > 0) {
                Console.WriteLine("GetData(" + intStream + ") = \"" + objCtrl.GetData(intStream).Replace("\r", "\\r") + "\"");
            }
        }
    }
}
