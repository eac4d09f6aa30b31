/*
 * Bridges .NET event subscriptions to a COM connection point, so handlers for four event kinds can
 * be attached to a COM object that exposes IConnectionPointContainer. Each add method looks up the
 * connection point if it has none, wraps the handler in a new sink helper, registers that helper
 * with Advise, and keeps it with its cookie in a shared list. Each remove method finds the first
 * helper holding an equal delegate and unregisters it with Unadvise. Once the list is empty it
 * releases the connection point, so a later add looks it up again. All add and remove calls lock
 * the provider instance.
 */
namespace AlertDispatcherLib
{
    internal sealed partial class IAlertDispatcherEvents_EventProvider : IAlertDispatcherEvents_Event, System.IDisposable
    {
        /// <summary>
        /// Set once by the constructor; Init asks it for the connection point each time the point
        /// has been released.
        /// </summary>
        private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
        /// <summary>
        /// Holds one helper per subscription, each carrying a single delegate and the cookie from
        /// its Advise call. This field and m_ConnectionPoint start null and are set to null
        /// together when the last helper is removed.
        /// </summary>
        private System.Collections.ArrayList m_aEventSinkHelpers;
        private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;

        /// <summary>
        /// Runs under the caller's lock whenever m_ConnectionPoint is null, and replaces the helper
        /// list with an empty one.
        /// </summary>
        void Init()
        {
            // The event interface's identifier, passed to FindConnectionPoint to select its
            // connection point.
            System.Guid g = typeof(IAlertDispatcherEvents).GUID;
            m_ConnectionPointContainer.FindConnectionPoint(ref g, out m_ConnectionPoint);
            m_aEventSinkHelpers = new System.Collections.ArrayList();
        }

        public void add_DebugLog (IAlertDispatcherEvents_DebugLogEventHandler handler)
        {
            // Locking on this serialises all eight add and remove methods, since they share the
            // list and the connection point.
            System.Threading.Monitor.Enter(this);
            try {
                // The first subscription, or the first after the last one was removed, fetches the
                // connection point anew.
                if (m_ConnectionPoint == null) Init();
                IAlertDispatcherEvents_SinkHelper sinkHelper = new IAlertDispatcherEvents_SinkHelper();
                // The cookie written here is the only key Unadvise accepts later, so it is kept on
                // the helper itself.
                m_ConnectionPoint.Advise(sinkHelper, out sinkHelper.m_dwCookie);
                sinkHelper.m_DebugLogDelegate = handler;
                // Adding the same handler twice yields two helpers with two cookies; each remove
                // call detaches only one of them.
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                System.Threading.Monitor.Exit(this);
            }
        }

        public void remove_DebugLog (IAlertDispatcherEvents_DebugLogEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try {
                // Null means no subscription is active, so removing then does nothing; a handler
                // not found in the list is likewise ignored.
                if (m_aEventSinkHelpers != null) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++) {
                        IAlertDispatcherEvents_SinkHelper sinkHelper = (IAlertDispatcherEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Helpers made for other events leave this delegate null and are skipped,
                        // so only DebugLog subscriptions match.
                        if (sinkHelper.m_DebugLogDelegate != null && sinkHelper.m_DebugLogDelegate.Equals(handler)) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // count was read before RemoveAt, so 1 here means the list is now
                            // empty. With two subscribers, removing one sees count 2 and keeps the
                            // point; removing the second sees 1 and releases it.
                            if (count == 1) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            // Stopping here is required: after RemoveAt the indexes shift and
                            // count is stale, and only one subscription is removed per call.
                            break;
                        }
                    }
                }
            }
            finally {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Same steps as add_DebugLog, storing the handler in the helper's ConnectedServer slot.
        /// The list and connection point are shared with the other events, so the point stays alive
        /// while any event has a subscriber.
        /// </summary>
        public void add_ConnectedServer (IAlertDispatcherEvents_ConnectedServerEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try {
                if (m_ConnectionPoint == null) Init();
                IAlertDispatcherEvents_SinkHelper sinkHelper = new IAlertDispatcherEvents_SinkHelper();
                m_ConnectionPoint.Advise(sinkHelper, out sinkHelper.m_dwCookie);
                sinkHelper.m_ConnectedServerDelegate = handler;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                System.Threading.Monitor.Exit(this);
            }
        }

        public void remove_ConnectedServer (IAlertDispatcherEvents_ConnectedServerEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try {
                if (m_aEventSinkHelpers != null) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++) {
                        IAlertDispatcherEvents_SinkHelper sinkHelper = (IAlertDispatcherEvents_SinkHelper)m_aEventSinkHelpers[i];
                        // Matches only helpers created by add_ConnectedServer, yet the release
                        // below depends on the total count across all four events.
                        if (sinkHelper.m_ConnectedServerDelegate != null && sinkHelper.m_ConnectedServerDelegate.Equals(handler)) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if (count == 1) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Same pattern for DisconnectedServer; its helper holds only this delegate, so the
        /// matching remove method finds it by that slot alone.
        /// </summary>
        public void add_DisconnectedServer (IAlertDispatcherEvents_DisconnectedServerEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try {
                if (m_ConnectionPoint == null) Init();
                IAlertDispatcherEvents_SinkHelper sinkHelper = new IAlertDispatcherEvents_SinkHelper();
                m_ConnectionPoint.Advise(sinkHelper, out sinkHelper.m_dwCookie);
                sinkHelper.m_DisconnectedServerDelegate = handler;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                System.Threading.Monitor.Exit(this);
            }
        }

        public void remove_DisconnectedServer (IAlertDispatcherEvents_DisconnectedServerEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try {
                if (m_aEventSinkHelpers != null) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++) {
                        IAlertDispatcherEvents_SinkHelper sinkHelper = (IAlertDispatcherEvents_SinkHelper)m_aEventSinkHelpers[i];
                        if (sinkHelper.m_DisconnectedServerDelegate != null && sinkHelper.m_DisconnectedServerDelegate.Equals(handler)) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            if (count == 1) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// Same pattern for MessageUpdate, sharing the lock, the list and the single connection
        /// point with the other three events.
        /// </summary>
        public void add_MessageUpdate (IAlertDispatcherEvents_MessageUpdateEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try {
                if (m_ConnectionPoint == null) Init();
                IAlertDispatcherEvents_SinkHelper sinkHelper = new IAlertDispatcherEvents_SinkHelper();
                m_ConnectionPoint.Advise(sinkHelper, out sinkHelper.m_dwCookie);
                sinkHelper.m_MessageUpdateDelegate = handler;
                m_aEventSinkHelpers.Add(sinkHelper);
            }
            finally {
                System.Threading.Monitor.Exit(this);
            }
        }

        public void remove_MessageUpdate (IAlertDispatcherEvents_MessageUpdateEventHandler handler)
        {
            System.Threading.Monitor.Enter(this);
            try {
                if (m_aEventSinkHelpers != null) {
                    int count = m_aEventSinkHelpers.Count;
                    for (int i = 0; i < count; i++) {
                        IAlertDispatcherEvents_SinkHelper sinkHelper = (IAlertDispatcherEvents_SinkHelper)m_aEventSinkHelpers[i];
                        if (sinkHelper.m_MessageUpdateDelegate != null && sinkHelper.m_MessageUpdateDelegate.Equals(handler)) {
                            m_aEventSinkHelpers.RemoveAt(i);
                            m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                            // As in the other remove methods, a MessageUpdate removal can release
                            // the connection point only if no helper of any event kind remains.
                            if (count == 1) {
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                                m_ConnectionPoint = null;
                                m_aEventSinkHelpers = null;
                            }
                            break;
                        }
                    }
                }
            }
            finally {
                System.Threading.Monitor.Exit(this);
            }
        }

        /// <summary>
        /// If container is not null and lacks IConnectionPointContainer, this cast throws
        /// InvalidCastException. No connection point is looked up until the first add.
        /// </summary>
        public IAlertDispatcherEvents_EventProvider (object container)
        {
            m_ConnectionPointContainer = (System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)container;
        }

        public void Dispose ()
        {
            // Runs Finalize directly, then SuppressFinalize keeps the garbage collector from
            // calling it again for this object.
            Finalize();
            System.GC.SuppressFinalize(this);
        }
    }
}
