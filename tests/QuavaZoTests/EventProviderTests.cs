// The event provider adds and removes handlers through the control's connection point.
using System.Collections.Generic;
using LANRAVIOStandIn;
using QuavaZo;
using Xunit;

/// <summary>
/// Checks that handlers added through a _DBPQCtrlEvents_EventProvider built on a
/// LANRAVIOCtrlStandIn get the control's events and stop getting them once removed. xUnit makes a
/// new instance for each fact, so each test has its own control and lstGot. In each test the first
/// FindFreeStream returns stream 1.
/// </summary>
public class EventProviderTests {
    private readonly LANRAVIOCtrlStandIn objCtrl = new LANRAVIOCtrlStandIn();
    private readonly List<string> lstGot = new List<string>();

    [Fact]
    public void HandlerGetsItsEventUntilRemoved() {
        _DBPQCtrlEvents_Event objEvents = new _DBPQCtrlEvents_EventProvider(objCtrl);
        _DBPQCtrlEvents_ConnectedEventHandler objConnected = intStream => lstGot.Add("Connected " + intStream);
        _DBPQCtrlEvents_DataAvailEventHandler objDataAvail = intStream => lstGot.Add("DataAvail " + intStream);
        objEvents.Connected += objConnected;
        objEvents.DataAvail += objDataAvail;
        int intStream1 = objCtrl.FindFreeStream();
        objCtrl.Connect(intStream1);
        // Connect raises Connected before it queues the greeting that raises DataAvail, which
        // gives this order.
        Assert.Equal(new[] { "Connected 1", "DataAvail 1" }, lstGot);

        objEvents.Connected -= objConnected;
        objEvents.DataAvail -= objDataAvail;
        lstGot.Clear();
        // After removal, the Connected and DataAvail raised here and by SendData reach no handler,
        // and Disconnected never had one.
        objCtrl.Disconnect(intStream1);
        objCtrl.Connect(intStream1);
        objCtrl.SendData(intStream1, "x", 1);
        Assert.Empty(lstGot);
    }

    [Fact]
    public void RemoveTakesOneOfTwiceAddedHandlerAndAddWorksAgainAfterLast() {
        _DBPQCtrlEvents_Event objEvents = new _DBPQCtrlEvents_EventProvider(objCtrl);
        _DBPQCtrlEvents_DisconnectedEventHandler objDisconnected = intStream => lstGot.Add("Disconnected " + intStream);
        // Removing a handler that was never added must leave nothing behind. Two adds and one
        // remove leave exactly one registration, so one Disconnected is recorded.
        objEvents.Disconnected -= objDisconnected;
        objEvents.Disconnected += objDisconnected;
        objEvents.Disconnected += objDisconnected;
        objEvents.Disconnected -= objDisconnected;
        int intStream1 = objCtrl.FindFreeStream();
        objCtrl.Connect(intStream1);
        objCtrl.Disconnect(intStream1);
        Assert.Equal(new[] { "Disconnected 1" }, lstGot);

        // This removes the last copy and then adds the handler again, showing that an add still
        // works after every handler is gone.
        objEvents.Disconnected -= objDisconnected;
        objEvents.Disconnected += objDisconnected;
        objCtrl.Connect(intStream1);
        objCtrl.Disconnect(intStream1);
        Assert.Equal(new[] { "Disconnected 1", "Disconnected 1" }, lstGot);
    }
}
