// STAND-IN for the AlertDispatcher COM server. There is no COM here and neither the component nor
// the SMS server behind it can be had, so this class takes their place: a gateway folder is the
// server (outbox/ for sent, inbox/ for incoming messages), and the sign-in is not rebuilt (any API
// paraphrase that is not empty is accepted). Its events reach .NET handlers as a COM object's do:
// through its connection point and an IAlertDispatcherEvents_EventProvider made over itself.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices.ComTypes;
using System.Threading;

namespace AlertDispatcherLib
{
    public class AlertDispatcherClass : AlertDispatcher, IConnectionPointContainer, IConnectionPoint
    {
        public const int InOutIncoming = 0;
        public const int InOutOutgoing = 1;
        public const int MessageStatusSent = 1;
        public const int MessageStatusReceived = 2;

        readonly IAlertDispatcherEvents_Event events;
        readonly Dictionary<int, IAlertDispatcherEvents> sinks = new Dictionary<int, IAlertDispatcherEvents>();
        int lastCookie;
        readonly object polling = new object();
        readonly Timer inboxTimer;

        public AlertDispatcherClass()
        {
            events = new IAlertDispatcherEvents_EventProvider(this);
            inboxTimer = new Timer(PollInbox, null, 1000, 1000);
        }

        public string APIParaphrase { get; set; } = "";

        static string Gateway => Path.GetFullPath(Environment.GetEnvironmentVariable("ALERTDISPATCHER_GATEWAY") ?? "gateway");

        /// <summary>Why the server cannot be used now, or null when it can.</summary>
        string Refusal()
        {
            if (string.IsNullOrEmpty(APIParaphrase)) return "API paraphrase is empty";
            if (!Directory.Exists(Gateway)) return "gateway folder " + Gateway + " does not exist";
            return null;
        }

        public void CheckServer()
        {
            string refusal = Refusal();
            Raise(sink => sink.DebugLog("Server " + Gateway + ": " + (refusal ?? "reachable, API paraphrase accepted")));
            if (refusal == null) Raise(sink => sink.ConnectedServer());
            else Raise(sink => sink.DisconnectedServer());
        }

        public string SendSms(string PhoneNumber, string Message, string Name, DateTime DateTime, int Priority, int Options, ref string TrackingID)
        {
            string refusal = Refusal() ?? (string.IsNullOrEmpty(PhoneNumber) ? "phone number is empty" : null);
            if (refusal != null) {
                Raise(sink => sink.DebugLog("SendSms refused: " + refusal));
                return refusal;
            }
            string id = Guid.NewGuid().ToString("N");
            Directory.CreateDirectory(Path.Combine(Gateway, "outbox"));
            File.WriteAllText(Path.Combine(Gateway, "outbox", id + ".txt"), PhoneNumber + "\n" + Message);
            TrackingID = id;
            Raise(sink => sink.MessageUpdate(id, MessageStatusSent, InOutOutgoing, PhoneNumber, Name, Message, "", "", DateTime, DateTime.Now));
            return "OK";
        }

        /// <summary>Each inbox/*.txt (phone number on the first line, the text after it) is received once.</summary>
        void PollInbox(object state)
        {
            lock (polling) {
                string inbox = Path.Combine(Gateway, "inbox");
                if (string.IsNullOrEmpty(APIParaphrase) || !Directory.Exists(inbox)) return;
                foreach (string file in Directory.GetFiles(inbox, "*.txt")) {
                    string[] lines = File.ReadAllText(file).TrimEnd().Split('\n', 2);
                    DateTime arrived = File.GetLastWriteTime(file);
                    File.Delete(file);
                    string text = lines.Length > 1 ? lines[1] : "";
                    Raise(sink => sink.MessageUpdate(Guid.NewGuid().ToString("N"), MessageStatusReceived, InOutIncoming, lines[0].Trim(), "", text, "", "", arrived, DateTime.Now));
                }
            }
        }

        void Raise(Action<IAlertDispatcherEvents> call)
        {
            IAlertDispatcherEvents[] advised;
            lock (sinks) {
                advised = new IAlertDispatcherEvents[sinks.Count];
                sinks.Values.CopyTo(advised, 0);
            }
            foreach (IAlertDispatcherEvents sink in advised) call(sink);
        }

        public event IAlertDispatcherEvents_DebugLogEventHandler DebugLog
        {
            add { events.DebugLog += value; }
            remove { events.DebugLog -= value; }
        }

        public event IAlertDispatcherEvents_ConnectedServerEventHandler ConnectedServer
        {
            add { events.ConnectedServer += value; }
            remove { events.ConnectedServer -= value; }
        }

        public event IAlertDispatcherEvents_DisconnectedServerEventHandler DisconnectedServer
        {
            add { events.DisconnectedServer += value; }
            remove { events.DisconnectedServer -= value; }
        }

        public event IAlertDispatcherEvents_MessageUpdateEventHandler MessageUpdate
        {
            add { events.MessageUpdate += value; }
            remove { events.MessageUpdate -= value; }
        }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            // Here an unknown interface gives a null ppCP without error; a real container fails
            // FindConnectionPoint with CONNECT_E_NOCONNECTION, which interop raises as a
            // COMException.
            ppCP = riid == typeof(IAlertDispatcherEvents).GUID ? this : null;
        }

        public void Advise(object pUnkSink, out int pdwCookie)
        {
            lock (sinks) {
                pdwCookie = ++lastCookie;
                // In this stub, a sink that does not implement IAlertDispatcherEvents throws
                // InvalidCastException here, whereas COM's Advise returns CONNECT_E_CANNOTCONNECT.
                sinks.Add(pdwCookie, (IAlertDispatcherEvents)pUnkSink);
            }
        }

        public void Unadvise(int dwCookie)
        {
            lock (sinks) sinks.Remove(dwCookie);
        }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) => throw new NotImplementedException();
        /// <summary>
        /// The COM contract has these two return the connection point's IID and its container; this
        /// stub throws instead.
        /// </summary>
        public void GetConnectionInterface(out Guid pIID) => throw new NotImplementedException();
        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) => throw new NotImplementedException();
        public void EnumConnections(out IEnumConnections ppEnum) => throw new NotImplementedException();
    }
}
