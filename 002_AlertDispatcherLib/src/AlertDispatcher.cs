/*
 * Gives .NET code the dispatcher component's COM events. IAlertDispatcherEvents is the sink
 * interface that a connection point calls, each of its four methods has a matching delegate, and
 * IAlertDispatcherEvents_Event exposes them as .NET events. The AlertDispatcher class interface
 * inherits those events, and IAlertDispatcherEvents_EventProvider implements them by passing each
 * handler on to its add_ and remove_ methods. Sink helpers, each listed with a connection-point
 * cookie, turn the server's calls back into delegate calls. Finalize unadvises every listed cookie
 * and then releases the connection point.
 */
namespace AlertDispatcherLib
{
    /// <summary>
    /// There is one delegate per sink method, with the same parameters, so a handler receives
    /// exactly what the server passed to the sink.
    /// </summary>
    public delegate void IAlertDispatcherEvents_DebugLogEventHandler(string Message);
    public delegate void IAlertDispatcherEvents_ConnectedServerEventHandler();
    public delegate void IAlertDispatcherEvents_DisconnectedServerEventHandler();
    public delegate void IAlertDispatcherEvents_MessageUpdateEventHandler(string TrackingID, int MessageStatus, int InOut, string PhoneNumber, string Name, string Message, string Keyword, string ErrorText, System.DateTime DateTime, System.DateTime FinishDateTime);

    /// <summary>
    /// The component's event interface: a connection point's sinks receive its calls.
    /// </summary>
    [System.Runtime.InteropServices.Guid("BDF481EB-04A3-4019-A2AC-91E5A10EF0DA")]
    public interface IAlertDispatcherEvents
    {
        void DebugLog(string Message);
        void ConnectedServer();
        void DisconnectedServer();
        void MessageUpdate(string TrackingID, int MessageStatus, int InOut, string PhoneNumber, string Name, string Message, string Keyword, string ErrorText, System.DateTime DateTime, System.DateTime FinishDateTime);
    }

    /// <summary>
    /// AlertDispatcher inherits this interface, so += and -= on a dispatcher reference reach these
    /// events; IAlertDispatcherEvents_EventProvider implements them explicitly.
    /// </summary>
    public interface IAlertDispatcherEvents_Event
    {
        event IAlertDispatcherEvents_DebugLogEventHandler DebugLog;
        event IAlertDispatcherEvents_ConnectedServerEventHandler ConnectedServer;
        event IAlertDispatcherEvents_DisconnectedServerEventHandler DisconnectedServer;
        event IAlertDispatcherEvents_MessageUpdateEventHandler MessageUpdate;
    }

    /// <summary>
    /// One sink per subscription: it holds the one delegate it was made for and calls it.
    /// </summary>
    internal sealed class IAlertDispatcherEvents_SinkHelper : IAlertDispatcherEvents
    {
        /// <summary>
        /// This is the cookie the connection point gave when the sink was advised; Finalize passes
        /// it back to Unadvise, so it must keep that value.
        /// </summary>
        public int m_dwCookie;
        /// <summary>
        /// Each forwarding method below checks only its own field for null, so a sink whose
        /// delegate for another event is unset ignores those calls; the tests expect each event to
        /// reach only its own handlers.
        /// </summary>
        public IAlertDispatcherEvents_DebugLogEventHandler m_DebugLogDelegate;
        public IAlertDispatcherEvents_ConnectedServerEventHandler m_ConnectedServerDelegate;
        public IAlertDispatcherEvents_DisconnectedServerEventHandler m_DisconnectedServerDelegate;
        public IAlertDispatcherEvents_MessageUpdateEventHandler m_MessageUpdateDelegate;

        public void DebugLog(string Message)
        {
            if (m_DebugLogDelegate != null) m_DebugLogDelegate(Message);
        }

        public void ConnectedServer()
        {
            if (m_ConnectedServerDelegate != null) m_ConnectedServerDelegate();
        }

        public void DisconnectedServer()
        {
            if (m_DisconnectedServerDelegate != null) m_DisconnectedServerDelegate();
        }

        public void MessageUpdate(string TrackingID, int MessageStatus, int InOut, string PhoneNumber, string Name, string Message, string Keyword, string ErrorText, System.DateTime DateTime, System.DateTime FinishDateTime)
        {
            if (m_MessageUpdateDelegate != null) m_MessageUpdateDelegate(TrackingID, MessageStatus, InOut, PhoneNumber, Name, Message, Keyword, ErrorText, DateTime, FinishDateTime);
        }
    }

    internal sealed partial class IAlertDispatcherEvents_EventProvider
    {
        /// <summary>
        /// These accessors exist only on an IAlertDispatcherEvents_Event reference and pass the
        /// handler to add_DebugLog or remove_DebugLog; the other three events follow the same
        /// pattern. The tests expect a handler added twice to run twice, and a remove of a handler
        /// never added to change nothing.
        /// </summary>
        event IAlertDispatcherEvents_DebugLogEventHandler IAlertDispatcherEvents_Event.DebugLog
        {
            add { add_DebugLog(value); }
            remove { remove_DebugLog(value); }
        }

        event IAlertDispatcherEvents_ConnectedServerEventHandler IAlertDispatcherEvents_Event.ConnectedServer
        {
            add { add_ConnectedServer(value); }
            remove { remove_ConnectedServer(value); }
        }

        event IAlertDispatcherEvents_DisconnectedServerEventHandler IAlertDispatcherEvents_Event.DisconnectedServer
        {
            add { add_DisconnectedServer(value); }
            remove { remove_DisconnectedServer(value); }
        }

        event IAlertDispatcherEvents_MessageUpdateEventHandler IAlertDispatcherEvents_Event.MessageUpdate
        {
            add { add_MessageUpdate(value); }
            remove { remove_MessageUpdate(value); }
        }

        /// <summary>
        /// Unadvises every sink still listed and releases the connection point, as the remove
        /// methods do for the last one. A finalizer must not throw, so failures are swallowed.
        /// </summary>
        void Finalize()
        {
            // The lock is taken on the provider itself for the whole teardown, and the finally
            // block exits it even when Unadvise or ReleaseComObject throws.
            System.Threading.Monitor.Enter(this);
            try {
                // With no connection point there is nothing to unadvise, but the finally block
                // still clears both fields.
                if (m_ConnectionPoint != null) {
                    // A failed Unadvise jumps to the empty catch, so sinks after it in the list
                    // stay advised and the connection point is not released.
                    foreach (IAlertDispatcherEvents_SinkHelper sinkHelper in m_aEventSinkHelpers)
                        m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
                }
            }
            catch (System.Exception) {
            }
            finally {
                // Clearing these in finally means a second call finds m_ConnectionPoint null and
                // skips the loop.
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
                System.Threading.Monitor.Exit(this);
            }
        }
    }

    /// <summary>
    /// The component's class interface. New AlertDispatcher() creates AlertDispatcherClass.
    /// </summary>
    [System.Runtime.InteropServices.ComImport]
    [System.Runtime.InteropServices.Guid("6C0D3E52-8B1F-4A7E-9E3D-2F5B7A41C9D8")]
    [System.Runtime.InteropServices.CoClass(typeof(AlertDispatcherClass))]
    public interface AlertDispatcher : IAlertDispatcherEvents_Event
    {
        void CheckServer();
        string SendSms(string PhoneNumber, string Message, string Name, System.DateTime DateTime, int Priority, int Options, ref string TrackingID);
        string APIParaphrase { get; set; }
    }
}
