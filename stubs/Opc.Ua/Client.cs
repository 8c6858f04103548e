// Stand-in for the OPC Foundation UA client stack: the session, subscription, monitored item and
// browser classes EvreRen.OPC.Client calls. A session talks to the in-process simulated server (SimulatedServer.cs).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Opc.Ua.Simulation;

namespace Opc.Ua.Client
{
    public delegate void NotificationEventHandler(Session session, NotificationEventArgs e);

    public class NotificationEventArgs : EventArgs
    {
        public NotificationEventArgs(NotificationMessage message) { NotificationMessage = message; }
        public NotificationMessage NotificationMessage { get; }
    }

    public class MonitoredItemNotificationEventArgs : EventArgs
    {
        public object NotificationValue { get; set; }
    }

    public class Session : SessionClient
    {
        private static int sessionCount;
        private readonly List<Subscription> subscriptions = new List<Subscription>();

        private Session(ConfiguredEndpoint endpoint, string sessionName, uint sessionTimeout, IUserIdentity identity)
        {
            Endpoint = endpoint.Description;
            SessionName = sessionName;
            SessionTimeout = sessionTimeout;
            Identity = identity;
            SessionId = new NodeId((uint)Interlocked.Increment(ref sessionCount), 1);
            DefaultSubscription = new Subscription();
            NodeCache = new NodeCache();
            Connected = true;
        }

        public event NotificationEventHandler Notification;

        public string SessionName { get; }
        public NodeId SessionId { get; }
        public EndpointDescription Endpoint { get; }
        public IUserIdentity Identity { get; private set; }
        public double SessionTimeout { get; }
        public int OperationTimeout { get; set; }
        public int KeepAliveInterval { get; set; }
        public Subscription DefaultSubscription { get; }
        public NodeCache NodeCache { get; }

        public IEnumerable<Subscription> Subscriptions
        {
            get { lock (subscriptions) return subscriptions.ToList(); }
        }

        /// <summary>Opens a session on the server that answers at the endpoint's url.</summary>
        public static Task<Session> Create(ApplicationConfiguration configuration, ConfiguredEndpoint endpoint, bool updateBeforeConnect,
            bool checkDomain, string sessionName, uint sessionTimeout, IUserIdentity identity, IList<string> preferredLocales)
        {
            // Only the endpoint url is used here; configuration, updateBeforeConnect, checkDomain
            // and preferredLocales are ignored, whereas the real Session.Create uses them to set
            // up and check the secure channel.
            SimulatedServer.Connect(endpoint.EndpointUrl);
            return Task.FromResult(new Session(endpoint, sessionName, sessionTimeout, identity));
        }

        public void AddSubscription(Subscription subscription)
        {
            subscription.Session = this;
            lock (subscriptions) subscriptions.Add(subscription);
        }

        public void UpdateSession(IUserIdentity identity, StringCollection preferredLocales)
        {
            // Only the identity is stored in this stub; the real UpdateSession reactivates the
            // session on the server with the new identity and locales.
            Identity = identity;
        }

        public void Close(int timeout)
        {
            // The timeout is ignored and nothing reaches a server; the stub only marks the session
            // closed and stops each subscription's timer.
            Connected = false;
            foreach (var subscription in Subscriptions)
                subscription.Delete();
        }

        public ResponseHeader Read(RequestHeader requestHeader, double maxAge, TimestampsToReturn timestampsToReturn, ReadValueIdCollection nodesToRead,
            out DataValueCollection results, out DiagnosticInfoCollection diagnosticInfos)
        {
            // maxAge, timestampsToReturn and the request header are ignored in this stub, while
            // the real call passes them to the server.
            CheckConnected();
            results = new DataValueCollection();
            results.AddRange(nodesToRead.Select(n => SimulatedServer.Read(n.NodeId, n.AttributeId)));
            diagnosticInfos = new DiagnosticInfoCollection();
            return new ResponseHeader();
        }

        /// <summary>Reads a node's value; throws when the server answers with a bad status.</summary>
        public DataValue ReadValue(NodeId nodeId)
        {
            CheckConnected();
            var value = SimulatedServer.Read(nodeId, Attributes.Value);
            if (StatusCode.IsBad(value.StatusCode))
                throw new ServiceResultException(value.StatusCode);
            return value;
        }

        public void ReadValues(IList<NodeId> nodeIds, IList<Type> expectedTypes, out List<object> values, out List<ServiceResult> errors)
        {
            CheckConnected();
            values = new List<object>();
            errors = new List<ServiceResult>();
            foreach (var nodeId in nodeIds)
            {
                var value = SimulatedServer.Read(nodeId, Attributes.Value);
                values.Add(StatusCode.IsBad(value.StatusCode) ? null : value.Value);
                errors.Add(new ServiceResult(value.StatusCode));
            }
        }

        public ResponseHeader Write(RequestHeader requestHeader, WriteValueCollection nodesToWrite, out StatusCodeCollection results, out DiagnosticInfoCollection diagnosticInfos)
        {
            CheckConnected();
            results = new StatusCodeCollection();
            results.AddRange(nodesToWrite.Select(w => SimulatedServer.Write(w.NodeId, w.AttributeId, w.Value?.Value)));
            diagnosticInfos = new DiagnosticInfoCollection();
            return new ResponseHeader { ServiceResult = results.FirstOrDefault(StatusCode.IsBad) };
        }

        public ResponseHeader HistoryRead(RequestHeader requestHeader, ExtensionObject historyReadDetails, TimestampsToReturn timestampsToReturn, bool releaseContinuationPoints,
            HistoryReadValueIdCollection nodesToRead, out HistoryReadResultCollection results, out DiagnosticInfoCollection diagnosticInfos)
        {
            CheckConnected();
            results = new HistoryReadResultCollection();
            foreach (var node in nodesToRead)
            {
                var details = historyReadDetails.Body as ReadRawModifiedDetails;
                results.Add(details == null
                    ? new HistoryReadResult { StatusCode = StatusCodes.BadHistoryOperationUnsupported }
                    : SimulatedServer.HistoryReadRaw(node.NodeId, details));
            }

            diagnosticInfos = new DiagnosticInfoCollection();
            return new ResponseHeader();
        }

        /// <summary>Calls a method of an object; the simulated plant offers none.</summary>
        public IList<object> Call(NodeId objectId, NodeId methodId, params object[] args)
        {
            CheckConnected();
            // Every call throws in this stub, unlike the real Session.Call, which invokes the
            // method on the server.
            throw new ServiceResultException(SimulatedServer.Find(methodId) == null ? StatusCodes.BadNodeIdUnknown : StatusCodes.BadMethodInvalid);
        }

        internal void OnNotification(NotificationMessage message) => Notification?.Invoke(this, new NotificationEventArgs(message));

        private void CheckConnected()
        {
            if (!Connected)
                throw new ServiceResultException(StatusCodes.BadNotConnected);
        }
    }

    public class NodeCache
    {
        public INode Find(ExpandedNodeId nodeId)
        {
            var id = (NodeId)nodeId;
            var node = SimulatedServer.Find(id);
            if (node == null)
                return null;
            // The node carries only its NodeId, unlike the real NodeCache, which fills in the
            // node's attributes from the server.
            return node.NodeClass == NodeClass.Variable ? new VariableNode { NodeId = id } : new Node { NodeId = id };
        }
    }

    public class Browser
    {
        public Browser(Session session) { Session = session; }
        public Session Session { get; }
        public bool ContinueUntilDone { get; set; }
        public bool IncludeSubtypes { get; set; }

        /// <summary>The forward hierarchical references of a node (its children).</summary>
        public ReferenceDescriptionCollection Browse(NodeId nodeId)
        {
            if (!Session.Connected)
                throw new ServiceResultException(StatusCodes.BadNotConnected);
            // ContinueUntilDone and IncludeSubtypes are ignored here; the stub returns the forward
            // hierarchical children.
            return SimulatedServer.Browse(nodeId);
        }
    }

    public class SessionReconnectHandler : IDisposable
    {
        public Session Session { get; set; }
        /// <summary>
        /// Empty here; the real handler reconnects a dropped session, and its Dispose stops that
        /// work.
        /// </summary>
        public void Dispose() { }
    }

    public class MonitoredItem
    {
        private static int handleCount;

        public MonitoredItem()
        {
            ClientHandle = (uint)Interlocked.Increment(ref handleCount);
            AttributeId = Attributes.Value;
            MonitoringMode = MonitoringMode.Reporting;
        }

        public MonitoredItem(MonitoredItem template) : this()
        {
            StartNodeId = template.StartNodeId;
            AttributeId = template.AttributeId;
            DisplayName = template.DisplayName;
            MonitoringMode = template.MonitoringMode;
            SamplingInterval = template.SamplingInterval;
            QueueSize = template.QueueSize;
            DiscardOldest = template.DiscardOldest;
        }

        public uint ClientHandle { get; }
        public NodeId StartNodeId { get; set; }
        public uint AttributeId { get; set; }
        public string DisplayName { get; set; }
        public MonitoringMode MonitoringMode { get; set; }
        public int SamplingInterval { get; set; }
        public uint QueueSize { get; set; }
        public bool DiscardOldest { get; set; }

        /// <summary>The last value reported, null before the first report.</summary>
        internal DataValue LastValue { get; set; }
    }

    /// <summary>
    ///     A subscription publishes, each publishing interval while publishing is enabled, the values of its
    ///     monitored items that changed since their last report (every item's first value included).
    /// </summary>
    public class Subscription
    {
        private readonly List<MonitoredItem> items = new List<MonitoredItem>();
        private Timer timer;

        internal Subscription()
        {
            PublishingInterval = 1000;
            DefaultItem = new MonitoredItem();
        }

        public Subscription(Subscription template)
        {
            DisplayName = template.DisplayName;
            PublishingInterval = template.PublishingInterval;
            PublishingEnabled = template.PublishingEnabled;
            DefaultItem = new MonitoredItem(template.DefaultItem);
        }

        public string DisplayName { get; set; }
        public int PublishingInterval { get; set; }
        public bool PublishingEnabled { get; set; }
        public MonitoredItem DefaultItem { get; }
        public bool PublishingStopped => Session == null || !Session.Connected;
        internal Session Session { get; set; }

        public IEnumerable<MonitoredItem> MonitoredItems
        {
            get { lock (items) return items.ToList(); }
        }

        public void Create()
        {
            if (Session == null)
                throw new ServiceResultException(StatusCodes.BadNotConnected, "The subscription is not added to a session.");
            timer = new Timer(_ => Publish(), null, PublishingInterval, PublishingInterval);
        }

        public void SetPublishingMode(bool enabled) => PublishingEnabled = enabled;

        public void AddItems(IEnumerable<MonitoredItem> monitoredItems)
        {
            lock (items)
                foreach (var item in monitoredItems.ToList())
                    if (!items.Contains(item))
                    {
                        item.LastValue = null;
                        items.Add(item);
                    }
        }

        public void RemoveItems(IEnumerable<MonitoredItem> monitoredItems)
        {
            lock (items)
                foreach (var item in monitoredItems.ToList())
                    items.Remove(item);
        }

        /// <summary>Items are created and deleted on the server as they are added and removed.</summary>
        public void ApplyChanges() { }

        internal void Delete()
        {
            timer?.Dispose();
            timer = null;
        }

        private void Publish()
        {
            if (!PublishingEnabled || PublishingStopped)
                return;
            var notification = new DataChangeNotification();
            lock (items)
                foreach (var item in items.Where(i => i.MonitoringMode == MonitoringMode.Reporting))
                {
                    // Values are sampled only when the publishing timer fires. SamplingInterval,
                    // QueueSize and DiscardOldest are ignored in this stub, whereas a real server
                    // samples at each item's own interval and queues the values.
                    var value = SimulatedServer.Read(item.StartNodeId, item.AttributeId);
                    if (item.LastValue == null || !Equals(item.LastValue.Value, value.Value) || item.LastValue.StatusCode.Code != value.StatusCode.Code)
                    {
                        item.LastValue = value;
                        notification.MonitoredItems.Add(new MonitoredItemNotification { ClientHandle = item.ClientHandle, Value = value });
                    }
                }

            if (notification.MonitoredItems.Count == 0)
                return;
            var message = new NotificationMessage();
            message.NotificationData.Add(new ExtensionObject(notification));
            Session.OnNotification(message);
        }
    }
}
