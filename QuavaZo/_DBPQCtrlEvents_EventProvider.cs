/*
 * Connects managed handlers of the control's four events to the COM connection point that raises
 * them. The constructor stores the event source's IConnectionPointContainer, and the first add_
 * calls Init to find the connection point and start an empty list of sinks. Every add_ creates one
 * sink holding one delegate, advises it and keeps it in that shared list. Every remove_ unadvises
 * the first matching sink, and when the list empties it releases the connection point so the next
 * add_ starts over. All add_ and remove_ methods lock the same object, so the list and connection
 * point change together.
 */
namespace QuavaZo {
    using System;
    using System.Reflection;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;
    using System.Collections;

    internal sealed partial class _DBPQCtrlEvents_EventProvider : _DBPQCtrlEvents_Event, IDisposable {
        /// <summary>
        /// Set only by the constructor; it is the sole source Init uses to get the connection
        /// point.
        /// </summary>
        private IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Holds sinks of all four event kinds together. It is null before the first add_ and again
        /// after the last sink is removed.
        /// </summary>
        private ArrayList m_aEventSinkHelpers;
        /// <summary>
        /// Null means not set up or torn down; every add_ tests this to decide whether to call Init
        /// first.
        /// </summary>
        private IConnectionPoint m_ConnectionPoint;
        /// <summary>
        /// Asks the container for the connection point of the event interface whose IID is built
        /// from the 16 bytes below. It then replaces the sink list with a new empty one.
        /// </summary>
        private void Init() {
            IConnectionPoint tmp1_CP;
            tmp1_CP = null;
            Guid tmp5_IID = new Guid(new byte[]{226,197,80,71,130,140,212,17,158,87,0,80,191,17,72,7});
            this.m_ConnectionPointContainer.FindConnectionPoint(ref tmp5_IID, out tmp1_CP);
            this.m_ConnectionPoint = (IConnectionPoint) tmp1_CP;
            this.m_aEventSinkHelpers = new ArrayList();
        }

        /// <summary>
        /// Each subscription gets its own sink and its own Advise. Adding the same handler twice
        /// therefore makes two registrations, and it is called twice per event.
        /// </summary>
        public void add_DataAvail(_DBPQCtrlEvents_DataAvailEventHandler a) {
            lock(this) {
                if (this.m_ConnectionPoint == null) {
                    this.Init();
                }
                _DBPQCtrlEvents_SinkHelper lSink = new _DBPQCtrlEvents_SinkHelper();
                int lCookie = 0;
                // Advise hands back a cookie naming this registration. It is stored on the sink
                // because remove_ must pass it to Unadvise.
                this.m_ConnectionPoint.Advise(lSink, out lCookie);
                lSink.m_dwCookie = lCookie;
                lSink.m_DataAvailDelegate = a;
                this.m_aEventSinkHelpers.Add(lSink);
            }
        }

        /// <summary>
        /// Scans in order for the first sink whose DataAvail delegate Equals a, meaning the same
        /// method and target. Only that sink is removed and unadvised; a handler added twice needs
        /// two removals. Sinks of other event kinds have null here and are skipped.
        /// </summary>
        public void remove_DataAvail(_DBPQCtrlEvents_DataAvailEventHandler a) {
            lock(this) {
                // Null before the first add_ or after teardown, so removing then does nothing.
                if (this.m_aEventSinkHelpers != null) {
                    int lCount = this.m_aEventSinkHelpers.Count;
                    int i = 0;
                    if (0 < lCount) {
                        do {
                            _DBPQCtrlEvents_SinkHelper lSink = (_DBPQCtrlEvents_SinkHelper) this.m_aEventSinkHelpers[i];
                            if (lSink.m_DataAvailDelegate != null && lSink.m_DataAvailDelegate.Equals(a)) {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(lSink.m_dwCookie);
                                // lCount was read before RemoveAt, so a value of 1 means the list
                                // is now empty. Example: with one DataAvail sink and one Connected
                                // sink, removing DataAvail sees lCount 2 and keeps the connection
                                // point; removing Connected then sees 1 and tears down.
                                if (lCount <= 1) {
                                    // Releases the runtime's reference to the connection point,
                                    // then clears both fields so the next add_ runs Init from
                                    // scratch.
                                    if (Marshal.IsComObject(this.m_ConnectionPoint)) Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i++;
                        } while (i < lCount);
                    }
                }
            }
        }

        /// <summary>
        /// Same flow as add_DataAvail; only the sink's MonDataAvail delegate is set.
        /// </summary>
        public void add_MonDataAvail(_DBPQCtrlEvents_MonDataAvailEventHandler a) {
            lock(this) {
                if (this.m_ConnectionPoint == null) {
                    this.Init();
                }
                _DBPQCtrlEvents_SinkHelper lSink = new _DBPQCtrlEvents_SinkHelper();
                int lCookie = 0;
                this.m_ConnectionPoint.Advise(lSink, out lCookie);
                lSink.m_dwCookie = lCookie;
                lSink.m_MonDataAvailDelegate = a;
                this.m_aEventSinkHelpers.Add(lSink);
            }
        }

        public void remove_MonDataAvail(_DBPQCtrlEvents_MonDataAvailEventHandler a) {
            lock(this) {
                if (this.m_aEventSinkHelpers != null) {
                    int lCount = this.m_aEventSinkHelpers.Count;
                    int i = 0;
                    if (0 < lCount) {
                        do {
                            _DBPQCtrlEvents_SinkHelper lSink = (_DBPQCtrlEvents_SinkHelper) this.m_aEventSinkHelpers[i];
                            // Matches only on the MonDataAvail field, so a DataAvail sink holding
                            // the same delegate is not touched.
                            if (lSink.m_MonDataAvailDelegate != null && lSink.m_MonDataAvailDelegate.Equals(a)) {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(lSink.m_dwCookie);
                                if (lCount <= 1) {
                                    if (Marshal.IsComObject(this.m_ConnectionPoint)) Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i++;
                        } while (i < lCount);
                    }
                }
            }
        }

        /// <summary>
        /// Same flow as add_DataAvail, storing the handler in the sink's Connected field.
        /// </summary>
        public void add_Connected(_DBPQCtrlEvents_ConnectedEventHandler a) {
            lock(this) {
                if (this.m_ConnectionPoint == null) {
                    this.Init();
                }
                _DBPQCtrlEvents_SinkHelper lSink = new _DBPQCtrlEvents_SinkHelper();
                int lCookie = 0;
                this.m_ConnectionPoint.Advise(lSink, out lCookie);
                lSink.m_dwCookie = lCookie;
                lSink.m_ConnectedDelegate = a;
                this.m_aEventSinkHelpers.Add(lSink);
            }
        }

        public void remove_Connected(_DBPQCtrlEvents_ConnectedEventHandler a) {
            lock(this) {
                if (this.m_aEventSinkHelpers != null) {
                    int lCount = this.m_aEventSinkHelpers.Count;
                    int i = 0;
                    if (0 < lCount) {
                        do {
                            _DBPQCtrlEvents_SinkHelper lSink = (_DBPQCtrlEvents_SinkHelper) this.m_aEventSinkHelpers[i];
                            // Only sinks created by add_Connected have this field set.
                            if (lSink.m_ConnectedDelegate != null && lSink.m_ConnectedDelegate.Equals(a)) {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(lSink.m_dwCookie);
                                if (lCount <= 1) {
                                    if (Marshal.IsComObject(this.m_ConnectionPoint)) Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i++;
                        } while (i < lCount);
                    }
                }
            }
        }

        /// <summary>
        /// Same flow as add_DataAvail, storing the handler in the sink's Disconnected field.
        /// </summary>
        public void add_Disconnected(_DBPQCtrlEvents_DisconnectedEventHandler a) {
            lock(this) {
                if (this.m_ConnectionPoint == null) {
                    this.Init();
                }
                _DBPQCtrlEvents_SinkHelper lSink = new _DBPQCtrlEvents_SinkHelper();
                int lCookie = 0;
                this.m_ConnectionPoint.Advise(lSink, out lCookie);
                lSink.m_dwCookie = lCookie;
                lSink.m_DisconnectedDelegate = a;
                this.m_aEventSinkHelpers.Add(lSink);
            }
        }

        public void remove_Disconnected(_DBPQCtrlEvents_DisconnectedEventHandler a) {
            lock(this) {
                if (this.m_aEventSinkHelpers != null) {
                    int lCount = this.m_aEventSinkHelpers.Count;
                    int i = 0;
                    if (0 < lCount) {
                        do {
                            _DBPQCtrlEvents_SinkHelper lSink = (_DBPQCtrlEvents_SinkHelper) this.m_aEventSinkHelpers[i];
                            // Only sinks created by add_Disconnected have this field set.
                            if (lSink.m_DisconnectedDelegate != null && lSink.m_DisconnectedDelegate.Equals(a)) {
                                this.m_aEventSinkHelpers.RemoveAt(i);
                                this.m_ConnectionPoint.Unadvise(lSink.m_dwCookie);
                                if (lCount <= 1) {
                                    if (Marshal.IsComObject(this.m_ConnectionPoint)) Marshal.ReleaseComObject(this.m_ConnectionPoint);
                                    this.m_ConnectionPoint = null;
                                    this.m_aEventSinkHelpers = null;
                                }
                                break;
                            }
                            i++;
                        } while (i < lCount);
                    }
                }
            }
        }

        /// <summary>
        /// Casting the event source asks it for IConnectionPointContainer, and throws
        /// InvalidCastException if it doesn't have one. Nothing is advised until the first add_.
        /// </summary>
        public _DBPQCtrlEvents_EventProvider(Object a) {
            this.m_ConnectionPointContainer = (IConnectionPointContainer) a;
        }

        public void Dispose() {
            // MethodInfo.Invoke dispatches virtually, so any Finalize override on this type runs
            // here. SuppressFinalize then stops the garbage collector from running it a second
            // time.
            typeof(object).GetMethod("Finalize", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(this, null);
            GC.SuppressFinalize(this);
        }
    }

}
