/*
 * Wraps one OPC UA session behind IClientBase. Init builds the application configuration and
 * certificate stores in code, picks a matching endpoint, opens a session with retries and, unless
 * browse-only, adds one subscription with publishing off. CreateNodeName turns paths such as
 * "Objects/Area/Tag" into NodeIds and fills the shared Lookup map by browsing; reads, writes,
 * browses, method calls and history reads all go through the session field. Variables registered
 * with AddVariable become monitored items when Start runs, and a worker thread rebuilds those
 * items after changes, watches for publishing to stop and recreates session and subscription after
 * 30 seconds offline. When a compressed JSON cache of static node data has been loaded, browsing
 * and static property lookups are answered from it instead of from the server.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using EvreRen.Common;
using EvreRen.OPC.Client.Interfaces;
using EvreRen.OPC.Client.XMLDA.Proxy;
using EvreRen.PhysicalQuantity;
using Newtonsoft.Json;
using NLog;
using Opc.Ua;
using Opc.Ua.Client;
using Opc.Ua.Configuration;
using ApplicationConfiguration = Opc.Ua.ApplicationConfiguration;
using ApplicationInstance = Opc.Ua.Configuration.ApplicationInstance;
using SessionReconnectHandler = Opc.Ua.Client.SessionReconnectHandler;
using Stopwatch = System.Diagnostics.Stopwatch;

namespace EvreRen.OPC.Client.UA
{
    /// <summary>
    /// The plain dictionaries variables and Lookup are filled by callers and by browsing. The
    /// concurrent maps are also touched by the worker thread that Start launches.
    /// </summary>
    public class ClientUABase : IClientBase
    {
        protected static readonly Logger Logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Static node data keyed by relative path and filled only by LoadStaticInformationCache.
        /// While it holds any entry, BrowseAll, BrowseDomains, BrowseItems and the static half of
        /// GetProperties answer from it and do not ask the server.
        /// </summary>
        private readonly ConcurrentDictionary<string, CacheVariable> staticInformationCache = new ConcurrentDictionary<string, CacheVariable>();
        /// <summary>
        /// History continuation points keyed by the name given to the history reads. A point stored
        /// for a name is sent with the next history read of that name.
        /// </summary>
        private readonly ConcurrentDictionary<string, byte[]> continuationPoints = new ConcurrentDictionary<string, byte[]>();
        /// <summary>
        /// Label and value pairs describing the connection. They are rebuilt at the end of each
        /// successful Init and exposed through Information.
        /// </summary>
        private readonly List<Tuple<string, string>> information = new List<Tuple<string, string>>();
        /// <summary>
        /// Holds one MonitoredItem per distinct relative URL. Subscribe fills it and hands all its
        /// values to the subscription; Unsubscribe empties it.
        /// </summary>
        private readonly ConcurrentDictionary<string, MonitoredItem> monitoredItems = new ConcurrentDictionary<string, MonitoredItem>();
        /// <summary>
        /// Maps a MonitoredItem's ClientHandle back to its relative URL, so SessionOnNotification
        /// can tell which registered variables a data change belongs to. It is filled and cleared
        /// together with monitoredItems.
        /// </summary>
        private readonly ConcurrentDictionary<uint, string> monitoredVariables = new ConcurrentDictionary<uint, string>();
        /// <summary>
        /// Holds values preloaded by LoadDynamicValuesCache. For any name present here,
        /// GetProperties takes the dynamic value from this map and does not read the server.
        /// </summary>
        private readonly ConcurrentDictionary<string, object> dynamicValuesCache = new ConcurrentDictionary<string, object>();
        /// <summary>
        /// Debounces subscription changes. AddVariable and RemoveVariable restart it, and the
        /// worker rebuilds the monitored items once more than 1000 ms have passed since the last
        /// restart. Subscribe and the worker then reset it to a stopped zero, so nothing is rebuilt
        /// again until the next change.
        /// </summary>
        private readonly Stopwatch updateTimer = new Stopwatch();
        /// <summary>
        /// Variables that want live updates, each under a fresh Guid per AddVariable call. The same
        /// IVariable, or several variables sharing one URL, can therefore be present more than
        /// once; Subscribe collapses them to distinct URLs.
        /// </summary>
        private readonly ConcurrentDictionary<Guid, IVariable> subscriptionVariables = new ConcurrentDictionary<Guid, IVariable>();
        /// <summary>
        /// Measures how long publishing has been stopped. Once it passes 30000 ms, the worker tries
        /// to create a new session and subscription.
        /// </summary>
        private readonly Stopwatch offlineTimer = new Stopwatch();

        /// <summary>
        /// Set by the constructor overload or by GetConfiguration during Init. CreateSession
        /// refuses to run while it is null, and Term detaches the validation handler from it.
        /// </summary>
        private ApplicationConfiguration applicationConfiguration;
        /// <summary>
        /// Created by CreateSession, and replaced by Browse and GetProperties whenever its session
        /// reports not connected. It stays null until a session exists, so browsing before a
        /// successful Init throws inside the caller's catch and is logged.
        /// </summary>
        private Browser browser;
        /// <summary>
        /// Set from the moment the worker sees publishing stopped until it sees publishing again,
        /// so Disconnected and Connected are each raised once per outage rather than on every pass.
        /// </summary>
        private bool offline;
        /// <summary>
        /// ClientReconnectComplete only accepts callbacks whose sender is the handler stored here.
        /// Term disposes it.
        /// </summary>
        private SessionReconnectHandler reconnectHandler;
        /// <summary>
        /// Loop flag for SubscriptionWorker. Start sets it before starting the thread, and Stop
        /// clears it before joining.
        /// </summary>
        private bool running;
        private Session session;
        private Thread subscriptionWorkerThread;
        /// <summary>
        /// Variables made through CreateVariable, keyed by relative URL. It is created by Init, so
        /// NumberOfVariables, CreateVariable, ToString and ReadSubscriptionValues need Init to have
        /// run first.
        /// </summary>
        private Dictionary<string, IVariable> variables;

        /// <summary>
        /// Root folder of the Directory certificate stores, which Init passes to GetConfiguration,
        /// so set it before Init. The folder names MachineDefault, UA Certificate Authorities, UA
        /// Applications and RejectedCertificates are appended directly, so the value needs a
        /// trailing separator.
        /// </summary>
        public string CertificateStoreBasePath { get; set; } = "%CommonApplicationData%\\CYVAVEX\\CertificateStores\\";

        public ClientUABase() { }

        /// <summary>
        /// Init overwrites this configuration when GetConfiguration succeeds, so a value given here
        /// only survives when Init is not called or its configuration step fails.
        /// </summary>
        public ClientUABase(ApplicationConfiguration configuration)
        {
            applicationConfiguration = configuration;
        }

        /// <summary>
        /// Used as the session name (when not empty) and in every log line. Init sets it.
        /// </summary>
        public string ClientRequestHandle { get; set; }
        public List<Tuple<string, string>> Information => information;
        public string LocaleID { get; set; }

        public string Password { get; private set; }

        /// <summary>
        /// Sampling interval in ms for newly built monitored items. Init resets it to 1000, so
        /// change it after Init; the new value applies the next time Subscribe runs.
        /// </summary>
        public int SamplingRate { get; set; }

        public string ServerUrl { get; private set; }

        public int SubscriptionPingRate { get; set; }

        public string UserName { get; private set; }
        public Manager QuantityManager { get; set; }
        public string CertificateFile { get; private set; }
        public AuthenticationMode AuthenticationMode { get; private set; }
        public SecurityPolicy SecurityPolicy { get; private set; }
        public SecurityMode SecurityMode { get; private set; }
        /// <summary>
        /// Passed to Session.Create as its domain check flag. Init overwrites whatever was set
        /// before.
        /// </summary>
        public bool CheckDomain { get; set; }
        /// <summary>
        /// Init overwrites this property. Only the value given to Init decides whether
        /// GetConfiguration attaches the auto-accept handler.
        /// </summary>
        public bool AutoAcceptUntrustedCertificates { get; set; }


        public bool IsOnline
        {
            get
            {
                // In the OPC UA client library Session derives from SessionClient, so this reports
                // the session's own Connected flag. A null session gives false.
                if (session is SessionClient sessionClient)
                {
                    return sessionClient.Connected;
                }

                return false;
            }
        }

        /// <summary>
        /// Cleared by Init and set by CreateSession on each failed attempt, so after a failed Init
        /// it holds the text of the last error CreateSession met.
        /// </summary>
        public string ErrorMessage { get; private set; }

        public int NumberOfVariables => variables.Count;
        /// <summary>
        /// Map from relative path to NodeId, shared by CreateNodeName and Browse. Init seeds it
        /// with the empty path for the root folder, and every browse adds the paths it visits.
        /// </summary>
        public Dictionary<string, NodeId> Lookup { get; set; }
        public event ConnectionStateChangedEventHandler ConnectionStateChanged;

        /// <summary>
        /// Registers a variable for live updates without contacting the server. The worker thread
        /// picks up the change once the updateTimer debounce has passed. A null variable is ignored
        /// but still restarts the timer, and TryAdd can only fail on a Guid collision.
        /// </summary>
        public void AddVariable(IVariable variable)
        {
            if (variable != null && !subscriptionVariables.TryAdd(Guid.NewGuid(), variable))
            {
                Logger.Error($"Client '{ClientRequestHandle}', variable '{variable.RelativeUrl}' could not be added to subscription");
            }

            updateTimer.Restart();
        }

        /// <summary>
        /// The three browse entry points differ only in their filter: all lists objects and
        /// variables, branch lists only objects, item lists only variables. With a loaded static
        /// cache the server is not contacted; otherwise the path is resolved by CreateNodeName and
        /// browsed live, and results are appended to the caller's list.
        /// </summary>
        public bool BrowseAll(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false)
        {
            if (staticInformationCache.Count > 0)
            {
                return BrowseCache(relativeUrl, browseFilter.all, ref list, deep, suppressError);
            }

            return Browse(new NodeId(CreateNodeName(relativeUrl)), browseFilter.all, ref list, relativeUrl, deep, suppressError);
        }

        public bool BrowseDomains(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false)
        {
            if (staticInformationCache.Count > 0)
            {
                return BrowseCache(relativeUrl, browseFilter.branch, ref list, deep, suppressError);
            }

            return Browse(new NodeId(CreateNodeName(relativeUrl)), browseFilter.branch, ref list, relativeUrl, deep, suppressError);
        }

        public bool BrowseItems(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false)
        {
            if (staticInformationCache.Count > 0)
            {
                return BrowseCache(relativeUrl, browseFilter.item, ref list, deep, suppressError);
            }

            return Browse(new NodeId(CreateNodeName(relativeUrl)), browseFilter.item, ref list, relativeUrl, deep, suppressError);
        }

        /// <summary>
        /// Returns the stored instance for a name already created, so each relative URL maps to one
        /// VariableUA. A new VariableUA is only stored when its GetProperties call for both kinds
        /// succeeds; otherwise null is returned and nothing is kept, so a later call tries again.
        /// </summary>
        public IVariable CreateVariable(string name, bool suppressError = false)
        {
            if (!variables.ContainsKey(name))
            {
                var variable = new VariableUA(this, name);
                if (variable.GetProperties(PropertyValues.Both, suppressError))
                {
                    variables.Add(name, variable);
                    return variable;
                }
                else
                {
                    return null;
                }
            }
            else
            {
                variables.TryGetValue(name, out var variable);
                return variable;
            }
        }

        /// <summary>
        /// Only forgets the variable in variables. A registration made through AddVariable stays in
        /// the subscription until RemoveVariable is called.
        /// </summary>
        public void DeleteVariable(IVariable variable)
        {
            if (variables.ContainsKey(variable.RelativeUrl))
            {
                variables.Remove(variable.RelativeUrl);
            }
        }

        /// <summary>
        /// Calls a server method by path. The parent path names the object and the full path names
        /// the method: "Objects/Pump/Start" calls method "Objects/Pump/Start" on object
        /// "Objects/Pump". A missing connection and any exception are only logged, so the caller
        /// gets no result either way.
        /// </summary>
        public void ExecuteMethod(string methodPath, FunctionParameter[] methodArguments)
        {
            try
            {
                if (session != null && session.Connected)
                {
                    var parts = methodPath.Split('/');
                    var partsToKeep = parts.Except(new[] { parts.Last() }).ToArray();
                    var objectNodeRelativePath = string.Join("/", partsToKeep);
                    NodeId objectId = new NodeId(CreateNodeName(objectNodeRelativePath));
                    var methodId = new NodeId(CreateNodeName(methodPath));

                    // Variant is a struct, so Cast<object> boxes each one to fit the object array
                    // taken by Session.Call. Argument order follows methodArguments.
                    var inputArguments = methodArguments.Select(functionParameter => new Variant { Value = functionParameter.Value })
                        .Cast<object>()
                        .ToArray();

                    session.Call(objectId, methodId, inputArguments);
                }
                else
                {
                    Logger.Error($"Execute method, '{ClientRequestHandle}', session not connected!");
                }
            }
            catch (Exception exception)
            {
                Logger.Error($"CallMethod '{ClientRequestHandle}', '{methodPath}' exception, '{exception.Message}'");
            }
        }

        /// <summary>
        /// Fills staticInformationCache from a single server variable. That variable's value is a
        /// string which DecompressString turns into a JSON list of CacheVariable. Entries are keyed
        /// by Path and merged into the existing cache unless clear is set.
        /// </summary>
        public ConcurrentDictionary<string, CacheVariable> LoadStaticInformationCache(string cacheVariablePath, bool clear = false, bool suppressError = false)
        {
            Logger.Info($"LoadStaticInformationCache, '{ClientRequestHandle}' loading...");
            try
            {
                if (clear)
                {
                    staticInformationCache.Clear();
                }

                // A failed read leaves value.Value null, so ToString on the next line throws, and
                // the catch returns null.
                Read(cacheVariablePath, out ItemData value, suppressError);
                var cache = JsonConvert.DeserializeObject<List<CacheVariable>>(DecompressString(value.Value.ToString()));
                // An empty list returns null, but a cache already cleared above stays empty.
                // Browsing and GetProperties then go back to asking the server.
                if (cache.Count == 0)
                {
                    Logger.Error($"LoadStaticInformationCache, '{ClientRequestHandle}' loaded, no items");
                    return null;
                }

                Logger.Info($"LoadStaticInformationCache, '{ClientRequestHandle}' loaded {cache.Count} items");
                foreach (var variable in cache)
                {
                    if (!staticInformationCache.TryAdd(variable.Path, variable))
                    {
                        staticInformationCache.TryUpdate(variable.Path, variable, variable);
                    }
                }

                // This returns the live cache, not a copy, so changes the caller makes to it
                // affect browsing and GetProperties.
                return staticInformationCache;
            }
            catch (Exception exception)
            {
                if (!suppressError)
                {
                    Logger.Error($"LoadStaticInformationCache, '{ClientRequestHandle}' exception, '{exception.Message}'");
                }
            }

            return null;
        }

        /// <summary>
        /// Builds the property list of one node in two halves chosen by kind. Dynamic adds Value,
        /// Timestamp and Quality. Static adds access rights, description and engineering data,
        /// either from the static cache, returning at once, or from the server via two attribute
        /// reads and the namespace-0 property children. A BadNodeIdUnknown from the value read with
        /// suppressError set is swallowed, and the call goes on without the three dynamic entries.
        /// </summary>
        public bool GetProperties(string name, out List<PropertyData> properties, PropertyValues kind = PropertyValues.Both, bool suppressError = false)
        {
            properties = new List<PropertyData>();
            try
            {
                var nodeId = new NodeId(CreateNodeName(name));
                if (kind == PropertyValues.Dynamic || kind == PropertyValues.Both)
                {
                    DataValue dataValue = null;
                    try
                    {
                        // A cached value gets the current UTC time as its timestamp and status
                        // code 0, which is Good, because the cache stores bare values without
                        // status or time.
                        if (dynamicValuesCache.ContainsKey(name))
                        {
                            if (dynamicValuesCache.TryGetValue(name, out var value))
                            {
                                dataValue = new DataValue { Value = value, SourceTimestamp = DateTime.UtcNow, StatusCode = new StatusCode(0) };
                            }
                        }
                        else
                        {
                            dataValue = ReadValue(nodeId);
                        }
                    }
                    catch (ServiceResultException serviceResultException)
                    {
                        var message = serviceResultException.Message;
                        // Logs and fails for every error except BadNodeIdUnknown when
                        // suppressError is set. In that one case dataValue stays null and the
                        // dynamic entries are left out.
                        if (message.Equals("BadNodeIdUnknown") && !suppressError || !message.Equals("BadNodeIdUnknown"))
                        {
                            Logger.Error($"GetProperties '{ClientRequestHandle}' ReadValue service result exception, '{serviceResultException.Message}' for variable:'{name}'");
                            return false;
                        }
                    }

                    if (dataValue != null)
                    {
                        // Quality is stored as the raw numeric status code here, unlike Read,
                        // which folds it into a QualityType.
                        properties.Add(new PropertyData { ID = PropertyID.Value, Value = dataValue.Value });
                        properties.Add(new PropertyData { ID = PropertyID.Timestamp, Value = dataValue.SourceTimestamp });
                        properties.Add(new PropertyData { ID = PropertyID.Quality, Value = dataValue.StatusCode.Code });
                    }
                }

                if (kind == PropertyValues.Static || kind == PropertyValues.Both)
                {
                    // A cache hit answers the static half and returns true immediately, adding
                    // optional fields only when they are set. On a miss, or with an empty cache,
                    // the server is queried below.
                    if (staticInformationCache.Count > 0)
                    {
                        if (staticInformationCache.ContainsKey(name))
                        {
                            staticInformationCache.TryGetValue(name, out var variable);
                            properties.Add(new PropertyData { ID = PropertyID.AccessRights, Value = variable.AccessRights });
                            properties.Add(new PropertyData { ID = PropertyID.Description, Value = variable.Description });

                            if (variable.MinEU != null)
                            {
                                properties.Add(new PropertyData { ID = PropertyID.LowEU, Value = variable.MinEU });
                            }

                            if (variable.MaxEU != null)
                            {
                                properties.Add(new PropertyData { ID = PropertyID.HighEU, Value = variable.MaxEU });
                            }

                            if (variable.FractionalDigits != null)
                            {
                                properties.Add(new PropertyData { ID = PropertyID.FractionalDigits, Value = variable.FractionalDigits.Value });
                            }

                            if (variable.Info != null)
                            {
                                properties.Add(new PropertyData { ID = PropertyID.Information, Value = variable.Info.Value });
                            }

                            if (variable.EU != null)
                            {
                                properties.Add(new PropertyData { ID = PropertyID.EngineeringUnits, Value = variable.EU });
                            }

                            if (variable.Quantity != null)
                            {
                                properties.Add(new PropertyData { ID = PropertyID.Quantity, Value = variable.Quantity });
                            }

                            if (variable.EUInfo != null)
                            {
                                properties.Add(new PropertyData { ID = PropertyID.EuInfo, Value = variable.EUInfo });
                            }
                            return true;
                        }
                        else
                        {
                            Logger.Info($"GetProperties '{ClientRequestHandle}', item '{name}' not found in cache");
                        }
                    }

                    // Description and AccessLevel come from ReadNode. If that fails, the failure
                    // is logged inside ReadNode and these entries are left out, but the property
                    // browse below still runs.
                    if (ReadNode(nodeId, out var description, out var accessLevel))
                    {
                        properties.Add(new PropertyData { ID = PropertyID.Description, Value = description });
                        properties.Add(new PropertyData { ID = PropertyID.AccessRights, Value = accessLevel });
                    }

                    // A Browser keeps the session it was built with, so once that session reports
                    // not connected, a fresh Browser is bound to the current session before
                    // browsing.
                    if (!browser.Session.Connected)
                    {
                        browser = new Browser(session)
                        {
                            ContinueUntilDone = true,
                            IncludeSubtypes = false
                        };
                    }

                    var childNodeDescriptions = browser.Browse(nodeId);
                    var nodeIds = new List<NodeId>();
                    var typeIds = new List<Type>();
                    var referenceDescriptions = new Dictionary<NodeId, ReferenceDescription>();
                    // Only variable children whose browse name is in namespace 0 are read, which
                    // is where the standard property names such as EURange and EngineeringUnits
                    // live. Children in other namespaces are ignored.
                    foreach (var item in childNodeDescriptions.Where(rd => rd.NodeClass == NodeClass.Variable))
                    {
                        if (item.BrowseName.NamespaceIndex == 0)
                        {
                            // The reference carries an ExpandedNodeId, which is turned into a
                            // plain NodeId by parsing its string form. That NodeId is both the
                            // read target and the key for its reference.
                            var itemNodeId = new NodeId(item.NodeId.ToString());
                            nodeIds.Add(itemNodeId);
                            // Every value is requested as object, so ReadValues applies no type
                            // conversion and passes on whatever the server returns.
                            typeIds.Add(typeof(object));
                            referenceDescriptions.Add(itemNodeId, item);
                        }
                    }

                    if (nodeIds.Count > 0)
                    {
                        // ReadValues returns values in the order of nodeIds, so the running index
                        // pairs each value with its node and reference description.
                        var values = ReadValues(nodeIds, typeIds);

                        var index = 0;
                        foreach (var node in nodeIds)
                        {
                            var referenceDescription = referenceDescriptions[node];
                            var value = values[index];

                            switch (referenceDescription.BrowseName.Name)
                            {
                                // EURange arrives as a Range and gives two entries: Low 0 and High
                                // 100 become LowEU 0 and HighEU 100. A value of another shape is
                                // skipped.
                                case "EURange":
                                    if (value is Range range)
                                    {
                                        properties.Add(new PropertyData { ID = PropertyID.LowEU, Value = range.Low });
                                        properties.Add(new PropertyData { ID = PropertyID.HighEU, Value = range.High });
                                    }

                                    break;
                                case "FractionalDigits":
                                    properties.Add(new PropertyData { ID = PropertyID.FractionalDigits, Value = value });
                                    break;
                                case "Information":
                                    properties.Add(new PropertyData { ID = PropertyID.Information, Value = value });
                                    break;
                                case "EngineeringUnits":
                                    // Only the display name text of the EUInformation is kept, not
                                    // its unit id or namespace.
                                    if (value is EUInformation euInformation)
                                    {
                                        properties.Add(new PropertyData { ID = PropertyID.EngineeringUnits, Value = euInformation.DisplayName.Text });
                                    }

                                    break;
                                case "Quantity":
                                    properties.Add(new PropertyData { ID = PropertyID.Quantity, Value = value });
                                    break;
                                // EnumStrings arrives as a LocalizedText array; its texts become a
                                // plain string array stored under EuInfo, the same id the static
                                // cache uses for EUInfo.
                                case "EnumStrings":
                                    var euInfo = new List<string>();
                                    if (value is LocalizedText[] localizedTexts)
                                    {
                                        euInfo.AddRange(localizedTexts.Select(t => t.Text));
                                        properties.Add(new PropertyData { ID = PropertyID.EuInfo, Value = euInfo.ToArray() });
                                    }

                                    break;
                            }

                            index++;
                        }
                    }
                }
            }
            catch (ServiceResultException serviceResultException)
            {
                // Every ServiceResultException that reaches here fails the call. suppressError
                // only silences the log for BadNodeIdUnknown.
                var message = serviceResultException.Message;
                if (message.Equals("BadNodeIdUnknown") && !suppressError || !message.Equals("BadNodeIdUnknown"))
                {
                    Logger.Error($"GetProperties '{ClientRequestHandle}' service result exception, '{serviceResultException.Message}' for variable:'{name}'");
                }

                return false;
            }
            catch (Exception exception)
            {
                Logger.Error($"GetProperties '{ClientRequestHandle}' exception, '{exception.Message}' for variable:'{name}'");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Stores the connection settings and resets defaults: locale en, SamplingRate 1000 ms and
        /// SubscriptionPingRate 30000 ms. It creates new variables and Lookup maps, so calling Init
        /// again discards earlier variables and resolved paths. It then runs GetConfiguration,
        /// CreateSession and, unless browseOnly, CreateSubscription in that order, returning false
        /// at the first failure.
        /// </summary>
        public virtual bool Init(
            string applicationName,
            string serverUrl,
            string clientRequestHandle,
            string userName,
            string password,
            bool browseOnly = false,
            IEventHandling eventHandling = null,
            IHistoryDataHandling historyDataHandling = null,
            SecurityMode securityMode = SecurityMode.None,
            SecurityPolicy securityPolicy = SecurityPolicy.None,
            AuthenticationMode authenticationMode = AuthenticationMode.Anonymous,
            string certificateFile = null,
            bool autoAcceptUntrustedCertificates = false,
            bool checkDomain = true)
        {
            Logger.Info($"Initializing OPC UA client url: '{serverUrl}' name: '{clientRequestHandle}'");
            ErrorMessage = string.Empty;
            ServerUrl = serverUrl;
            ClientRequestHandle = clientRequestHandle;
            LocaleID = "en";
            UserName = userName;
            Password = password;
            SecurityMode = securityMode;
            SecurityPolicy = securityPolicy;
            AuthenticationMode = authenticationMode;
            CertificateFile = certificateFile;
            AutoAcceptUntrustedCertificates = autoAcceptUntrustedCertificates;
            CheckDomain = checkDomain;
            variables = new Dictionary<string, IVariable>();
            SamplingRate = 1000;
            SubscriptionPingRate = 30000;
            // Only the empty path is known at first. CreateNodeName maps an empty path to this
            // root folder, and browsing adds every other path.
            Lookup = new Dictionary<string, NodeId> { { string.Empty, ObjectIds.RootFolder } };
            // GetConfiguration does not write ErrorMessage, so a failure at this step returns
            // false with ErrorMessage still empty.
            if (!GetConfiguration(applicationName, AutoAcceptUntrustedCertificates, CertificateStoreBasePath))
            {
                return false;
            }

            if (!CreateSession())
            {
                return false;
            }

            // With browseOnly no subscription is made. Start would then throw, because it takes
            // the session's first subscription without checking.
            if (!browseOnly && !CreateSubscription())
            {
                return false;
            }

            QuantityManager = new Manager(string.Empty);

            // The list is cleared first so repeated Init calls do not pile up entries.
            information.Clear();
            if (session != null)
            {
                information.Add(new Tuple<string, string>("Session name", session.SessionName));
                information.Add(new Tuple<string, string>("Session id", session.SessionId.ToString()));
                information.Add(new Tuple<string, string>("Application name", session.Endpoint.Server.ApplicationName.Text));
            }

            information.Add(new Tuple<string, string>("Endpoint url", ServerUrl));
            information.Add(new Tuple<string, string>("Security mode", SecurityMode.ToString()));
            information.Add(new Tuple<string, string>("Security policy", SecurityPolicy.ToString()));
            information.Add(new Tuple<string, string>("User identity", AuthenticationMode.ToString()));
            information.Add(new Tuple<string, string>("User name", UserName));
            return true;
        }

        /// <summary>
        /// The worker thread raises this when publishing stops or resumes, so handlers run on that
        /// thread.
        /// </summary>
        public void OnConnectionStateChanged(ConnectionState connectionState)
        {
            ConnectionStateChanged?.Invoke(connectionState);
        }

        /// <summary>
        /// Does nothing in this class; derived classes can override it to forward events.
        /// MainSubscriptionOnConnectionStateChanged calls it with alarm or status details.
        /// </summary>
        public virtual void RaiseEvent(string message,
            object[] arguments,
            EvreRen.Common.Level level,
            EvreRen.Common.Guids identifiers,
            string logicalPath = "",
            string physicalPath = "",
            EvreRen.Common.Domain domain = EvreRen.Common.Domain.CyvaVexEvent,
            EvreRen.Common.EventType eventType = EvreRen.Common.EventType.Diagnositics,
            DateTime timestamp = new DateTime())
        {
        }

        /// <summary>
        /// Reads one name at a time, each as a separate server request. values keeps the order of
        /// names, and a failed read still contributes an ItemData with only Name set.
        /// </summary>
        public void Read(string[] names, out List<ItemData> values, bool suppressError = false)
        {
            values = new List<ItemData>();
            foreach (var name in names)
            {
                Read(name, out var itemData, suppressError);
                values.Add(itemData);
            }
        }

        /// <summary>
        /// Sends all names in one ReadValues call, each requested as object, and returns the values
        /// in the order of names. An empty array returns at once because there is nothing to send.
        /// </summary>
        public void ReadValues(string[] names, out object[] values)
        {
            if (names.Length == 0)
            {
                values = Array.Empty<object>();
                return;
            }
            
            var nodes = new List<NodeId>();
            var types = new List<Type>();

            foreach (var name in names)
            {
                nodes.Add(new NodeId(CreateNodeName(name)));
                types.Add(typeof(object));
            }

            values = ReadValues(nodes, types).ToArray();
        }

        /// <summary>
        /// Returns true whenever the session is connected, even if the value read failed and was
        /// swallowed; in that case value carries only the name. False means no connection or an
        /// exception outside the value read.
        /// </summary>
        public bool Read(string name, out ItemData value, bool suppressError = false)
        {
            value = new ItemData { Name = name };
            try
            {
                if (session != null && session.Connected)
                {
                    var nodeId = new NodeId(CreateNodeName(name));
                    DataValue dataValue = null;
                    try
                    {
                        dataValue = ReadValue(nodeId);
                    }
                    catch (ServiceResultException serviceResultException)
                    {
                        var message = serviceResultException.Message;
                        if (message.Equals("BadNodeIdUnknown") && !suppressError || !message.Equals("BadNodeIdUnknown"))
                        {
                            Logger.Error($"Read '{ClientRequestHandle}' ReadValue service result exception, '{serviceResultException.Message}' for variable:'{name}'");
                        }
                    }

                    if (dataValue != null)
                    {
                        value.Value = dataValue.Value;
                        // The timestamp is the server timestamp, whereas GetProperties reports the
                        // source timestamp.
                        value.Timestamp = dataValue.ServerTimestamp;
                        // The status folds into three levels: a Good status gives good, an
                        // Uncertain one gives uncertain, and any Bad status gives bad.
                        value.Quality = DataValue.IsGood(dataValue) ? QualityType.good : DataValue.IsUncertain(dataValue) ? QualityType.uncertain : QualityType.bad;
                    }

                    return true;
                }

                Logger.Error($"Read '{ClientRequestHandle}', session not connected!");
            }
            catch (ServiceResultException serviceResultException)
            {
                var message = serviceResultException.Message;
                if (message.Equals("BadNodeIdUnknown") && !suppressError || !message.Equals("BadNodeIdUnknown"))
                {
                    Logger.Error($"Read '{ClientRequestHandle}' service result exception, '{serviceResultException.Message}' for variable:'{name}'");
                }
            }
            catch (Exception exception)
            {
                Logger.Error($"Read '{ClientRequestHandle}' exception, '{exception.Message}'");
            }

            return false;
        }

        /// <summary>
        /// Reads all names in one batch and stores each non-null value under its name, replacing an
        /// earlier value, for later GetProperties calls. An empty list succeeds without a server
        /// call. A failed batch read throws before the loop, returns false and leaves the cache
        /// unchanged.
        /// </summary>
        public bool LoadDynamicValuesCache(List<string> names)
        {
            try
            {
                if (names.Count == 0)
                {
                    return true;
                }
                var nodes = new List<NodeId>();
                var types = new List<Type>();
                foreach (var name in names)
                {
                    nodes.Add(new NodeId(CreateNodeName(name)));
                    types.Add(typeof(object));
                }

                var values = ReadValues(nodes, types);

                for (var i = 0; i < names.Count; i++)
                {
                    // Null values are not cached, so those names keep any older cached value or,
                    // if they have none, fall back to live reads in GetProperties.
                    if (values[i] != null)
                    {
                        if (!dynamicValuesCache.TryAdd(names[i], values[i]))
                        {
                            dynamicValuesCache.TryUpdate(names[i], values[i], dynamicValuesCache[names[i]]);
                        }
                    }
                }

                return true;
            }
            catch (Exception exception)
            {
                Logger.Error($"LoadDynamicValuesCache '{ClientRequestHandle}' exception, '{exception.Message}'");
            }

            return false;
        }

        /// <summary>
        /// Returns immediately. The history is loaded on a thread-pool task and handed to the
        /// variable through SetHistory, so callers only see the result through the variable.
        /// </summary>
        public void ReadHistory(IVariable variable, DateTime? timeStampStart, DateTime? timeStampEnd, bool thinOut)
        {
            Task.Factory.StartNew(() =>
            {
                LoadHistory(variable, timeStampStart, timeStampEnd, thinOut);
            });
        }

        /// <summary>
        /// Polls current values once and copies them into the matching entries of variables. With
        /// null, every created variable is read; otherwise only the given ones, each of which must
        /// already be in variables, because an unknown name throws and the catch ends the whole
        /// update. Reads run with suppressError.
        /// </summary>
        public void ReadSubscriptionValues(IEnumerable<IVariable> forcedVariables)
        {
            try
            {
                var all = forcedVariables?.Select(variable => variable.RelativeUrl).ToArray()
                          ?? variables.Values.Select(variable => variable.RelativeUrl).ToArray();

                Read(all, out var values, true);
                foreach (var itemData in values)
                {
                    // The timestamp is copied even when the value is null, so a failed read still
                    // updates Timestamp (to the default ItemData value) while Value and Quality
                    // stay unchanged.
                    variables[itemData.Name].Timestamp = itemData.Timestamp;
                    if (itemData.Value != null)
                    {
                        variables[itemData.Name].Quality = itemData.Quality;
                        variables[itemData.Name].QualityGood = itemData.Quality == QualityType.good;
                        variables[itemData.Name].Value = itemData.Value;
                    }
                    else
                    {
                        Logger.Error($"ReadSubscriptionValues '{ClientRequestHandle}', item '{itemData.Name}' null");
                    }
                }
            }
            catch (Exception exception)
            {
                Logger.Error($"ReadSubscriptionValues '{ClientRequestHandle}' exception, '{exception.Message}'");
            }
        }

        /// <summary>
        ///     Public methods
        /// </summary>
        /// <param name="variable"></param>
        public void RemoveVariable(IVariable variable)
        {
            // Removes one registration of the variable, the first Guid entry found for it; a
            // variable added twice keeps one copy. Only an actual removal restarts updateTimer, so
            // the worker rebuilds the monitored items after the debounce.
            if (subscriptionVariables.Values.Contains(variable))
            {
                var keyOfValue = subscriptionVariables.FirstOrDefault(x => x.Value == variable).Key;
                if (subscriptionVariables.TryRemove(keyOfValue, out _))
                {
                }
                else
                {
                    Logger.Error($"Client '{ClientRequestHandle}', variable '{variable.RelativeUrl}' could not be removed from  subscription");
                }

                updateTimer.Restart();
            }
        }

        /// <summary>
        /// Needs Init without browseOnly. It builds the monitored items for all registered
        /// variables and turns on publishing of the session's first subscription, which
        /// CreateSubscription left disabled. Only then does it set running and start the worker
        /// thread. A second Start while running only logs a warning.
        /// </summary>
        public void Start()
        {
            if (running)
            {
                Logger.Warn($"Client '{ClientRequestHandle}', unable to start, subscription already started");
                return;
            }

            Subscribe();
            session.Subscriptions.First().PublishingEnabled = true;
            session.Subscriptions.First().SetPublishingMode(true);
            running = true;
            subscriptionWorkerThread = new Thread(SubscriptionWorker);
            subscriptionWorkerThread.Start();
        }

        /// <summary>
        /// Clears running so the worker leaves its loop, waits up to 5 s for it, then disables
        /// publishing and removes all monitored items. Registered variables stay in
        /// subscriptionVariables, so a later Start subscribes them again.
        /// </summary>
        public void Stop()
        {
            if (!running)
            {
                Logger.Warn($"Client '{ClientRequestHandle}', unable to stop, subscription not started");
                return;
            }

            try
            {
                Logger.Info($"Client '{ClientRequestHandle}', stopping subscription");
                running = false;
                subscriptionWorkerThread?.Join(5000);
            }
            catch (Exception exception)
            {
                Logger.Error($"Client '{ClientRequestHandle}', exception stopping subscription, '{exception.Message}'");
            }

            if (subscriptionWorkerThread != null && subscriptionWorkerThread.ThreadState == System.Threading.ThreadState.Running)
            {
                Logger.Error($"Client '{ClientRequestHandle}', aborting subscription thread");
                subscriptionWorkerThread.Abort();
            }

            var subscription = session?.Subscriptions.FirstOrDefault();
            if (subscription != null)
            {
                subscription.PublishingEnabled = false;
                subscription.SetPublishingMode(false);
            }

            Unsubscribe();
        }

        public string Subscribe(string[] names, int subscriptionPingRate, int samplingRate, float deadband, bool enableBuffering)
        {
            return null;
        }

        public void SubscriptionCancel(string serverSubscriptionHandle)
        {
        }

        public List<ItemData[]> SubscriptionPolledRefresh(string[] serverSubHandles, uint holdTime, uint waitTime, out Subscription.Result result)
        {
            result = Subscription.Result.Success;
            return null;
        }



        /// <summary>
        /// Stores the new credentials, which CreateSession also uses for every later session, and
        /// applies them to the live session at once. Without a session only the stored values
        /// change.
        /// </summary>
        public void UpdateUserIdentity(AuthenticationMode authenticationMode, string userName, string password, string certificateFile = null)
        {
            Logger.Info($"Update user identity '{ClientRequestHandle}'");

            AuthenticationMode = authenticationMode;
            UserName = userName;
            Password = password;
            CertificateFile = certificateFile;
            session?.UpdateSession(CreateIdentity(), null);
        }

        /// <summary>
        /// Disposes any reconnect handler, closes the session with a 10000 ms timeout, and detaches
        /// the certificate validation handler that GetConfiguration may have attached. The worker
        /// thread is not touched here, so call Stop first while subscriptions are running.
        /// </summary>
        public virtual void Term()
        {
            Logger.Info($"Disconnected '{ClientRequestHandle}'");

            if (reconnectHandler != null)
            {
                reconnectHandler.Dispose();
                reconnectHandler = null;
            }

            if (session != null)
            {
                session.Close(10000);
                session = null;
            }

            if (applicationConfiguration != null)
            {
                // Removing a handler that was never added has no effect on a .NET event, so this
                // runs whether or not auto-accept was on.
                applicationConfiguration.CertificateValidator.CertificateValidation -= CertificateValidatorCertificateValidation;
            }
        }

        public override string ToString()
        {
            return $"Url:'{ServerUrl}' Variables:{variables.Count}";
        }

        /// <summary>
        /// Writes the Value attribute of one node, wrapping the object in a Variant so its .NET
        /// type decides the OPC UA type sent. The result is true only for a good status; a missing
        /// connection or an exception is logged and gives false.
        /// </summary>
        public bool Write(string name, object value, bool suppressError = false)
        {
            try
            {
                if (session != null && session.Connected)
                {
                    var nodesToWrite = new WriteValueCollection();
                    var valueToWrite = new WriteValue { NodeId = new NodeId(CreateNodeName(name)), AttributeId = Attributes.Value, Value = new DataValue(new Variant(value)) };
                    nodesToWrite.Add(valueToWrite);
                    session.Write(null, nodesToWrite, out var results, out _);
                    return StatusCode.IsGood(results[0]);
                }
                else
                {
                    Logger.Error($"Write single item '{ClientRequestHandle}' '{name}', session not connected!");
                }
            }
            catch (Exception exception)
            {
                Logger.Error($"Write single item '{ClientRequestHandle}' '{name}' exception, '{exception.Message}'");
            }

            return false;
        }

        /// <summary>
        /// Pairs names and values by position in one Write request and returns true only when every
        /// result is good. A values array shorter than names throws IndexOutOfRangeException while
        /// the request is built, which is logged and returns false before anything is sent.
        /// </summary>
        public bool Write(string[] names, object[] values, bool suppressError = false)
        {
            try
            {
                if (session != null && session.Connected)
                {
                    var nodesToWrite = new WriteValueCollection();
                    var index = 0;
                    foreach (var name in names)
                    {
                        var valueToWrite = new WriteValue { NodeId = new NodeId(CreateNodeName(name)), AttributeId = Attributes.Value, Value = new DataValue(new Variant(values[index++])) };
                        nodesToWrite.Add(valueToWrite);
                    }

                    var response = session.Write(null, nodesToWrite, out var results, out _);

                    Logger.Info($"Write multiple items '{ClientRequestHandle}' '{string.Join(", ", names)}' operation completed, response:{response}");
                    return results.All(StatusCode.IsGood);
                }
                else
                {
                    Logger.Error($"Write multiple items '{ClientRequestHandle}' '{string.Join(", ", names)}', session not connected!");
                }
            }
            catch (Exception exception)
            {
                Logger.Error($"Write multiple items '{ClientRequestHandle}' '{string.Join(", ", names)}' exception, '{exception.Message}'");
            }

            return false;
        }

        /// <summary>
        ///     Protected methods
        /// </summary>
        /// <param name="variable"></param>
        /// <param name="timeStampStart"></param>
        /// <param name="timeStampEnd"></param>
        /// <param name="thinOut"></param>
        protected virtual void LoadHistory(IVariable variable, DateTime? timeStampStart, DateTime? timeStampEnd, bool thinOut)
        {
            try
            {
                var dataValues = ReadHistoryRaw(variable.RelativeUrl, false, false, timeStampStart, timeStampEnd, null);
                if (dataValues != null && dataValues.Count > 0)
                {
                    variable.SetHistory(new History
                    {
                        Values = dataValues.Select(dataValue => Convert.ToDouble(dataValue.Value)).ToArray(),
                        Timestamps = dataValues.Select(dataValue => dataValue.SourceTimestamp).ToArray()
                    });
                    return;
                }
            }
            catch (Exception exception)
            {
                Logger.Error($"LoadHistory '{ClientRequestHandle}' '{variable.RelativeUrl}' exception, '{exception.Message}'");
            }

            variable.SetHistory(null);
        }

        /// <summary>
        /// Formats milliseconds for the log as hours:minutes:seconds,milliseconds; 15000 gives
        /// 00:00:15,000. Only the hours component of the TimeSpan is printed, so whole days drop
        /// out: 90000000 ms, which is 25 h, prints as 01:00:00,000.
        /// </summary>
        private static string TimeConversion(double milliseconds)
        {
            var ts = TimeSpan.FromMilliseconds(milliseconds);
            return $"{ts.Hours:D2}:{ts.Minutes:D2}:{ts.Seconds:D2},{ts.Milliseconds:D3}";
        }

        /// <summary>
        /// Expects Base64 text whose bytes start with a four-byte Int32, read by BitConverter in
        /// machine byte order, giving the uncompressed length, followed by a GZip stream. The
        /// prefix sizes the output buffer, and the remaining bytes are decompressed into it and
        /// decoded as UTF-8. For example, 204 decoded bytes whose prefix says 1000 give a 1000-byte
        /// buffer filled from the last 200 bytes.
        /// </summary>
        private static string DecompressString(string value)
        {
            var gZipBuffer = Convert.FromBase64String(value);
            using (var ms = new MemoryStream())
            {
                var msgLength = BitConverter.ToInt32(gZipBuffer, 0);
                ms.Write(gZipBuffer, 4, gZipBuffer.Length - 4);
                var buffer = new byte[msgLength];
                // The stream is rewound after writing so GZipStream reads the compressed bytes
                // from the start.
                ms.Position = 0;
                using (var zip = new GZipStream(ms, CompressionMode.Decompress))
                {
                    zip.Read(buffer, 0, buffer.Length);
                }

                return Encoding.UTF8.GetString(buffer);
            }
        }

        /// <summary>
        ///     Private methods
        /// </summary>
        /// <param name="e"></param>
        private static void CertificateValidatorCertificateValidation(CertificateValidator validator, CertificateValidationEventArgs e)
        {
            e.Accept = true;
            Logger.Info($"Accepting untrusted certificate: Subject:    {e.Certificate.Subject}");
            Logger.Info($"Accepting untrusted certificate: Issuer:     {(e.Certificate.Subject == e.Certificate.Issuer ? "Self-signed" : e.Certificate.Issuer)}");
            Logger.Info($"Accepting untrusted certificate: Thumbprint: {e.Certificate.Thumbprint}");
        }

        /// <summary>
        /// Asks the server's discovery service for its endpoints and returns the first one matching
        /// scheme, security mode and security policy, or null when none match.
        /// </summary>
        private static EndpointDescription SelectEndpoint(string discoveryUrl, SecurityMode securityMode, SecurityPolicy securityPolicy, int operationTimeout = -1)
        {
            // needed for validating the server
            if (discoveryUrl.StartsWith(Utils.UriSchemeHttps) && !discoveryUrl.EndsWith("/discovery"))
            {
                discoveryUrl += "/discovery";
            }

            var uri = new Uri(discoveryUrl);
            var endpointConfiguration = EndpointConfiguration.Create();

            // Only a positive timeout replaces the default from EndpointConfiguration.Create.
            // CreateSession passes -1, so the default applies there.
            if (operationTimeout > 0)
            {
                endpointConfiguration.OperationTimeout = operationTimeout;
            }
            EndpointDescription selectedEndpoint = null;
            // The discovery client is disposed once the endpoints are fetched; only the chosen
            // description is kept.
            using (var client = DiscoveryClient.Create(uri, endpointConfiguration))
            {
                var endpointCollection = client.GetEndpoints(null);

                foreach (var endPoint in endpointCollection)
                {
                    // Matches on three things. The endpoint URL must use the same scheme. The
                    // security mode must have the same integer value as the requested
                    // SecurityMode, so the enum values have to line up with the OPC UA ones. The
                    // policy URI text after '#' must equal the SecurityPolicy name ignoring case,
                    // so a URI ending in #Basic256Sha256 matches a member named Basic256Sha256.
                    if (endPoint.EndpointUrl.StartsWith(uri.Scheme) &&
                        (int)endPoint.SecurityMode == (int)securityMode &&
                        endPoint.SecurityPolicyUri.Split('#')[1].ToUpper() == securityPolicy.ToString().ToUpper())
                    {
                        selectedEndpoint = endPoint;
                        break;
                    }
                }
            }

            // Null when nothing matched. CreateSession turns that into the "No matching endpoint
            // available" error.
            return selectedEndpoint;
        }

        /// <summary>
        /// Lists the children of one node, recursing when deep is set, and appends paths built from
        /// display names to list while recording each path's NodeId in Lookup. Objects go in for
        /// the all and branch filters, variables for all and item; no other node class is listed.
        /// </summary>
        private bool Browse(NodeId nodeId, browseFilter filter, ref List<string> list, string path, bool deep = true, bool suppressError = false)
        {
            var successful = true;
            try
            {
                if (!browser.Session.Connected)
                {
                    browser = new Browser(session)
                    {
                        ContinueUntilDone = true,
                        IncludeSubtypes = false
                    };
                }

                // ContinueUntilDone makes the Browser follow continuation points, so all children
                // arrive in one collection.
                var childNodeDescriptions = browser.Browse(nodeId);
                foreach (var item in childNodeDescriptions)
                {
                    switch (item.NodeClass)
                    {
                        case NodeClass.Object:
                            if (filter == browseFilter.all || filter == browseFilter.branch)
                            {
                                // Paths are built from display names, not browse names: path
                                // Objects plus child Plant gives Objects/Plant. Lookup keeps the
                                // first NodeId seen for a path, so siblings with the same display
                                // name share one entry.
                                var p = string.IsNullOrEmpty(path) ? item.DisplayName.Text : path + "/" + item.DisplayName.Text;
                                // An object path already in the list is neither added nor browsed
                                // again, so the same object reached twice under one path is walked
                                // only once.
                                if (!list.Contains(p))
                                {
                                    list.Add(p);
                                    if (!Lookup.ContainsKey(p))
                                    {
                                        // Rebuilding a NodeId from the ExpandedNodeId's identifier
                                        // and namespace index stores a plain NodeId, whose string
                                        // form CreateNodeName returns.
                                        Lookup.Add(p, new NodeId(item.NodeId.Identifier, item.NodeId.NamespaceIndex));
                                    }

                                    if (deep)
                                    {
                                        Browse((NodeId)item.NodeId, filter, ref list, p, true, suppressError);
                                    }
                                }
                            }

                            break;
                        case NodeClass.Variable:
                            if (filter == browseFilter.all || filter == browseFilter.item)
                            {
                                var p = string.IsNullOrEmpty(path) ? item.DisplayName.Text : path + "/" + item.DisplayName.Text;
                                // Variables are not checked against the list, so a repeated path
                                // is added again.
                                list.Add(p);
                                if (!Lookup.ContainsKey(p))
                                {
                                    Lookup.Add(p, new NodeId(item.NodeId.Identifier, item.NodeId.NamespaceIndex));
                                }

                                if (deep)
                                {
                                    var doDeep = true;
                                    // Deep browsing also enters variables to list their children.
                                    // It skips them when the session's node cache shows a
                                    // HasCause, HasNotifier or HasEventSource reference on the
                                    // node.
                                    if (session.NodeCache.Find(item.NodeId) is VariableNode node)
                                    {
                                        foreach (var reference in node.ReferenceTable)
                                        {
                                            if (reference.ReferenceTypeId == ReferenceTypeIds.HasCause ||
                                                reference.ReferenceTypeId == ReferenceTypeIds.HasNotifier ||
                                                reference.ReferenceTypeId == ReferenceTypeIds.HasEventSource)
                                            {
                                                doDeep = false;
                                                break;
                                            }
                                        }
                                    }

                                    if (doDeep)
                                    {
                                        Browse((NodeId)item.NodeId, filter, ref list, p, true, suppressError);
                                    }
                                }
                            }

                            break;
                        // Methods are never listed, whatever the filter or depth; the listed node
                        // classes after it are ignored too.
                        case NodeClass.Method:
                            if ((filter != browseFilter.all && filter != browseFilter.item) || deep == false)
                            {
                                break;
                            }

                            break;
                        case NodeClass.Unspecified:
                            break;
                        case NodeClass.ObjectType:
                            break;
                        case NodeClass.VariableType:
                            break;
                        case NodeClass.ReferenceType:
                            break;
                        case NodeClass.DataType:
                            break;
                        case NodeClass.View:
                            break;
                        default:
                            // A NodeClass outside the listed ones throws, and the catch below
                            // turns that into a logged false for this level.
                            throw new ArgumentOutOfRangeException();
                    }
                }
            }
            catch (Exception exception)
            {
                // Recursive calls log their own failures, but their results are not passed up, so
                // only a failure at this node makes the return value false.
                Logger.Error($"Browse '{ClientRequestHandle}' ID '{nodeId}' exception, '{exception.Message}'");
                successful = false;
            }

            return successful;
        }

        /// <summary>
        /// Turns a relative path into a NodeId string. An empty path gives the Lookup root, and a
        /// string already starting with ns= passes through unchanged. Objects, Types and Views map
        /// to the standard folders i=85, i=86 and i=87 in namespace 0. Paths under Objects are
        /// resolved through Lookup; any other path becomes a string id in namespace 2 under /Root/,
        /// so Area/Temp gives ns=2;s=/Root/Area/Temp.
        /// </summary>
        internal string CreateNodeName(string path)
        {
            if (string.IsNullOrEmpty(path))
            {
                return Lookup[string.Empty].ToString();
            }

            if (path.StartsWith("ns="))
            {
                return path;
            }

            if (path.Equals("Objects"))
            {
                return "ns=0;i=85";
            }

            if (path.Equals("Types"))
            {
                return "ns=0;i=86";
            }

            if (path.Equals("Views"))
            {
                return "ns=0;i=87";
            }

            // Walks the path one prefix at a time, browsing each prefix one level deep to add its
            // children to Lookup. For Objects/Plant/Tank: the first prefix, Objects, needs no
            // check, and browsing it adds Objects/Plant. Objects/Plant must then be known and is
            // browsed, adding Objects/Plant/Tank, which is finally looked up. A prefix missing
            // from Lookup returns null at once.
            if (path.StartsWith("Objects"))
            {
                if (Lookup.ContainsKey(path))
                {
                    return Lookup[path].ToString();
                }

                var parts = path.Split('/');
                var p = string.Empty;
                foreach (var item in parts)
                {
                    p = string.IsNullOrEmpty(p) ? item : p + "/" + item;
                    if (p != item)
                    {
                        if (!Lookup.ContainsKey(p))
                        {
                            Logger.Error($"CreateNodeName, no node id for relative url '{path}'");
                            return null;
                        }
                    }

                    var list = new List<string>();
                    BrowseAll(p, ref list, false);
                }

                if (Lookup.ContainsKey(path))
                {
                    return Lookup[path].ToString();
                }

                // Falling through here logs the miss and still returns the namespace-2 form of the
                // path.
                Logger.Error($"CreateNodeName, no node id for relative url '{path}'");
            }

            return "ns=2;s=/Root/" + path;
        }

        /// <summary>
        /// Reads Description and AccessLevel in one Read call and checks the response against the
        /// request. A missing description gives null text, and a null access level stays 0. Any
        /// failure is logged and returns false with null and 0.
        /// </summary>
        private bool ReadNode(NodeId nodeId, out LocalizedText description, out byte accessLevel)
        {
            try
            {
                var valueIds = new ReadValueIdCollection
                {
                    new ReadValueId
                    {
                        NodeId = nodeId,
                        AttributeId = Attributes.Description
                    },
                    new ReadValueId
                    {
                        NodeId = nodeId,
                        AttributeId = Attributes.AccessLevel
                    }
                };

                session.Read(
                    null,
                    0,
                    TimestampsToReturn.Neither,
                    valueIds,
                    out var results,
                    out var diagnosticInfos);

                // ValidateResponse throws when the result count does not match the request, so
                // results[0] and results[1] exist whenever execution goes on.
                ClientBase.ValidateResponse(results, valueIds);
                ClientBase.ValidateDiagnosticInfos(diagnosticInfos, valueIds);

                description = results[0].GetValue(LocalizedText.Null).Text;
                accessLevel = 0;
                if (results[1].Value != null)
                {
                    // AccessLevel is the OPC UA access bit mask byte; it is passed on unchanged
                    // and becomes the AccessRights property.
                    accessLevel = (byte)results[1].GetValue(typeof(byte));
                }

                return true;
            }
            catch (Exception exception)
            {
                Logger.Error($"ReadNode '{nodeId}' exception, '{exception.Message}'");
            }

            description = null;
            accessLevel = 0;
            return false;
        }

        /// <summary>
        /// Lists cached children of relativeUrl: entries whose ParentId equals the VariableId of
        /// that path's entry. An entry with a Type counts as an item and one without as a branch,
        /// and deep recursion only enters branches. An unknown path is logged at info level and
        /// still returns true with nothing added.
        /// </summary>
        private bool BrowseCache(string relativeUrl, browseFilter filter, ref List<string> list, bool deep = true, bool suppressError = false)
        {
            var successful = true;
            try
            {
                if (staticInformationCache.ContainsKey(relativeUrl))
                {
                    staticInformationCache.TryGetValue(relativeUrl, out var v);

                    // This scans every cache value for each visited node, so a deep browse costs
                    // the number of visited branches times the cache size.
                    foreach (var variable in staticInformationCache.Values.Where(node => node.ParentId == v.VariableId))
                    {
                        if (variable.Type != null)
                        {
                            if (filter == browseFilter.all || filter == browseFilter.item)
                            {
                                list.Add(variable.Path);
                            }
                        }
                        else
                        {
                            if (filter == browseFilter.all || filter == browseFilter.branch)
                            {
                                list.Add(variable.Path);
                            }

                            if (deep)
                            {
                                // The recursive call relies on the default deep of true, which
                                // matches here because recursion only happens when deep is set.
                                BrowseCache(variable.Path, filter, ref list);
                            }
                        }
                    }
                }
                else
                {
                    Logger.Info($"Browse '{ClientRequestHandle}', item '{relativeUrl}' not found in cache");
                }
            }
            catch (Exception exception)
            {
                Logger.Error($"Browse '{ClientRequestHandle}' internal cache exception, '{exception.Message}'");
                successful = false;
            }

            return successful;
        }

        private void FindServers(string address = "192.168.5.117")
        {
            var endpointConfiguration = EndpointConfiguration.Create(applicationConfiguration);
            var servers = new List<string>();

            using (var client = DiscoveryClient.Create(new Uri($"opc.tcp://{address}:4840"), endpointConfiguration))
            {
                var applications = client.FindServers(null);

                foreach (var application in applications)
                {
                    if (application.ApplicationType == ApplicationType.DiscoveryServer)
                    {
                        continue;
                    }

                    foreach (var discoveryUrl in application.DiscoveryUrls)
                    {
                        var url = discoveryUrl;
                        if (url.EndsWith("/discovery"))
                        {
                            url = url.Substring(0, url.Length - "/discovery".Length);
                        }

                        if (!servers.Contains(url))
                        {
                            servers.Add(url);
                        }
                    }
                }
            }
        }

        /// <summary>
        ///     Create the client UA session.
        /// </summary>
        /// <returns></returns>
        private bool CreateSession()
        {
            if (applicationConfiguration == null)
            {
                Logger.Error($"CreateSession, client:'{ClientRequestHandle}', no application configuration");
                ErrorMessage = "No application configuration";
                return false;
            }

            try
            {
                var endpointDescription = SelectEndpoint(ServerUrl, SecurityMode, SecurityPolicy, -1);
                if (endpointDescription == null)
                {
                    Logger.Error($"CreateSession, client:'{ClientRequestHandle}', no matching endpoint available");
                    ErrorMessage = "No matching endpoint available";
                    return false;
                }

                var endpointConfiguration = EndpointConfiguration.Create(applicationConfiguration);
                // EndpointUrl is set back to ServerUrl, so the session connects to the address the
                // caller gave rather than the one in the server's endpoint description.
                var endpointConfigured = new ConfiguredEndpoint(null, endpointDescription, endpointConfiguration)
                {
                    EndpointUrl = new Uri(ServerUrl)
                };
                Logger.Warn($"CreateSession, client:'{ClientRequestHandle}', using endpoint '{endpointConfigured}'");

                var identity = CreateIdentity();

                // While no session is held, at most three attempts run; three failed attempts cost
                // about 6 s of sleeping plus the time of each attempt.
                const int uaConnectionRetryTimes = 3;
                var uaConnectionRetryCount = 0;
                do
                {
                    try
                    {
                        // Session.Create is run on the thread pool and its result waited for
                        // synchronously. The arguments are: no endpoint update before connecting,
                        // CheckDomain as the domain check flag, ClientRequestHandle or, if empty,
                        // the application name as session name, a requested timeout of 60000 ms,
                        // and the identity built above.
                        session = Task.Run(() => Session.Create(
                            applicationConfiguration,
                            endpointConfigured,
                            false,
                            CheckDomain,
                            string.IsNullOrEmpty(ClientRequestHandle) ? applicationConfiguration.ApplicationName : ClientRequestHandle,
                            60000,
                            identity,
                            null)).GetAwaiter().GetResult();
                    }
                    catch (ServiceResultException serviceResultException)
                    {
                        uaConnectionRetryCount++;
                        // The result's string form picks the log line and, together with the inner
                        // result, becomes ErrorMessage for this attempt.
                        var code = serviceResultException.Result.ToString();
                        ErrorMessage = $"{code} - {serviceResultException.InnerResult}";
                        switch (code)
                        {
                            case "BadCertificateUntrusted":
                                Logger.Error($"CreateSession, client:'{ClientRequestHandle}', BadCertificateUntrusted '{serviceResultException.InnerResult}' '{serviceResultException.Message}' ({uaConnectionRetryCount})");
                                break;
                            case "BadCertificateHostNameInvalid":
                                Logger.Error($"CreateSession, client:'{ClientRequestHandle}', BadCertificateHostNameInvalid '{serviceResultException.InnerResult}' '{serviceResultException.Message}' ({uaConnectionRetryCount})");
                                break;
                            case "BadUserAccessDenied":
                                Logger.Error($"CreateSession, client:'{ClientRequestHandle}', BadUserAccessDenied '{serviceResultException.InnerResult}' '{serviceResultException.Message}' ({uaConnectionRetryCount})");
                                break;
                            case "BadSecureChannelClosed":
                                Logger.Error($"CreateSession, client:'{ClientRequestHandle}', BadSecureChannelClosed '{serviceResultException.InnerResult}' '{serviceResultException.Message}' ({uaConnectionRetryCount})");
                                break;
                            case "BadConfigurationError":
                                Logger.Error($"CreateSession, client:'{ClientRequestHandle}', BadConfigurationError '{serviceResultException.InnerResult}' '{serviceResultException.Message}' ({uaConnectionRetryCount})");
                                break;
                            default:
                                Logger.Error($"CreateSession, client:'{ClientRequestHandle}', Unknown '{serviceResultException.InnerResult}' '{serviceResultException.Message}' ({uaConnectionRetryCount})");
                                break;
                        }

                        Thread.Sleep(2000);
                    }
                    catch (Exception exception)
                    {
                        uaConnectionRetryCount++;
                        Logger.Error($"CreateSession, client:'{ClientRequestHandle}', exception:'{exception.Message}' ({uaConnectionRetryCount})");
                        ErrorMessage = exception.Message;
                        // When there is an inner exception, its message is logged as well and
                        // replaces the outer one in ErrorMessage.
                        if (exception.InnerException != null)
                        {
                            Logger.Error($"CreateSession, client:'{ClientRequestHandle}', inner exception:'{exception.InnerException.Message}' ({uaConnectionRetryCount})");
                            ErrorMessage = exception.InnerException.Message;
                        }

                        Thread.Sleep(2000);
                    }
                } while (session == null && uaConnectionRetryCount < uaConnectionRetryTimes);

                if (session != null)
                {
                    // Every new session gets 4000 ms per service call and a 15000 ms keep-alive,
                    // replacing the operation timeout it received from the configuration.
                    session.OperationTimeout = 4000;
                    session.KeepAliveInterval = 15000;
                    Logger.Info($"CreateSession, client:'{ClientRequestHandle}', default time out: {TimeConversion(applicationConfiguration.ClientConfiguration.DefaultSessionTimeout)}");
                    Logger.Info($"CreateSession, client:'{ClientRequestHandle}', time out: {TimeConversion(session.SessionTimeout)}");
                    Logger.Info($"CreateSession, client:'{ClientRequestHandle}', keep alive interval: {TimeConversion(session.KeepAliveInterval)}");
                    Logger.Info($"CreateSession, client:'{ClientRequestHandle}', operation time out: {TimeConversion(session.OperationTimeout)}");

                    // A new Browser is bound to the new session, so browsing after the worker
                    // recreates a session uses that session.
                    browser = new Browser(session)
                    {
                        ContinueUntilDone = true,
                        IncludeSubtypes = false
                    };

                    return true;
                }
            }
            catch (Exception exception)
            {
                Logger.Error($"CreateSession, client:'{ClientRequestHandle}', exception:'{exception.Message}'");
                ErrorMessage = exception.Message;
            }

            return false;
        }

        /// <summary>
        /// Looks up the application's own certificate and deletes its thumbprint from the trusted
        /// peer store, falling back to the configured thumbprint when the certificate itself is not
        /// found. It then deletes the certificate from its own store. Failures are only logged.
        /// </summary>
        private void DeleteCertificates()
        {
            Logger.Error($"DeleteCertificates, client:'{ClientRequestHandle}'");
            try
            {
                var id = applicationConfiguration.SecurityConfiguration.ApplicationCertificate;
                X509Certificate2 certificate;
                if (id != null)
                {
                    certificate = Task.Run(() => id.Find()).GetAwaiter().GetResult();
                    if (applicationConfiguration.SecurityConfiguration != null)
                    {
                        if (applicationConfiguration.SecurityConfiguration.TrustedPeerCertificates != null)
                        {
                            var thumbprint = id.Thumbprint;
                            if (certificate != null)
                            {
                                thumbprint = certificate.Thumbprint;
                            }

                            using (var store = applicationConfiguration.SecurityConfiguration.TrustedPeerCertificates.OpenStore())
                            {
                                Task.Run(() => store.Delete(thumbprint)).GetAwaiter().GetResult();
                            }
                        }
                    }

                    if (certificate != null)
                    {
                        using (var store = id.OpenStore())
                        {
                            Task.Run(() => store.Delete(certificate.Thumbprint)).GetAwaiter().GetResult();
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                Logger.Error($"DeleteCertificates, client:'{ClientRequestHandle}', exception:'{exception.Message}'");
            }
        }
        /// <summary>
        /// Builds the user identity from the current AuthenticationMode and stored credentials.
        /// Password serves as the key password for Certificate, as the token for JWT (with the
        /// fixed user name token), and, encoded as UTF-16, as the issued token data for
        /// IssuedToken. Unknown modes fall back to anonymous, and a certificate file that cannot be
        /// loaded throws out to the caller.
        /// </summary>
        private UserIdentity CreateIdentity()
        {
            switch (AuthenticationMode)
            {
                case AuthenticationMode.Anonymous:
                    return new UserIdentity();
                case AuthenticationMode.UserName:
                    return new UserIdentity(UserName, Password);
                case AuthenticationMode.Certificate:
                    return new UserIdentity(new X509Certificate2(CertificateFile, Password));
                case AuthenticationMode.JWT:
                    return new UserIdentity("token", Password);
                case AuthenticationMode.IssuedToken:
                    return new UserIdentity(new IssuedIdentityToken
                    {
                        DecryptedTokenData = Encoding.Unicode.GetBytes(Password),
                        IssuedTokenType = IssuedTokenType.AccessToken
                    });
                default:
                    return new UserIdentity();
            }
        }

        /// <summary>
        /// Adds one subscription to the session, cloned from the session's default, with a 1000 ms
        /// publishing interval and publishing off, and hooks SessionOnNotification to the session.
        /// Start and the worker turn publishing on later and always use the session's first
        /// subscription. Failures are logged and return false.
        /// </summary>
        private bool CreateSubscription()
        {
            if (session == null)
            {
                Logger.Error($"CreateSubscription, client:'{ClientRequestHandle}', no session");
                return false;
            }
            try
            {
                var subscription = new Opc.Ua.Client.Subscription(session.DefaultSubscription)
                {
                    DisplayName = "Subscription " + ClientRequestHandle,
                    PublishingInterval = 1000,
                    PublishingEnabled = false
                };
                session.AddSubscription(subscription);
                // Create registers the subscription on the server, so it needs a connected
                // session. Publishing is then switched off explicitly on the server side, matching
                // PublishingEnabled false set above.
                subscription.Create();
                subscription.SetPublishingMode(false);
                // The handler is attached to the session that was just used. When the worker
                // recreates the session, it calls this again, so the new session gets its own
                // handler.
                session.Notification += SessionOnNotification;
                Logger.Info($"CreateSubscription, client:'{ClientRequestHandle}', subscription created, publishing interval: {TimeConversion(subscription.PublishingInterval)}");
                return true;
            }
            catch (Exception exception)
            {
                Logger.Error($"CreateSubscription exception, client:'{ClientRequestHandle}', exception:'{exception.Message}'");
            }

            return false;
        }

        /// <summary>
        /// Runs every 500 ms while running is set. It rebuilds the monitored items once updateTimer
        /// passes 1000 ms. It watches whether the first subscription has stopped publishing,
        /// raising Disconnected once and then polling every 5 s; when publishing resumes it raises
        /// Connected, rebuilds the items and enables publishing. Exceptions are logged and followed
        /// by a 5 s pause.
        /// </summary>
        private void SubscriptionWorker()
        {
            while (running)
            {
                try
                {
                    // running is checked again because Stop may have cleared it during the last
                    // sleep. Reset leaves the timer stopped at zero, so the next rebuild waits for
                    // another AddVariable or RemoveVariable.
                    if (updateTimer.ElapsedMilliseconds > 1000 && running)
                    {
                        try
                        {
                            // Unsubscribe first empties monitoredItems and monitoredVariables.
                            // Subscribe uses TryAdd, so without this the old items of paths
                            // already present would be kept and sent again.
                            Unsubscribe();
                            Subscribe();
                        }
                        finally
                        {
                            updateTimer.Reset();
                        }
                    }

                    // The worker treats the library's PublishingStopped flag on the first
                    // subscription as the connection being lost.
                    if (session.Subscriptions.First().PublishingStopped)
                    {
                        if (!offline)
                        {
                            Logger.Warn($"SubscriptionWorker '{ClientRequestHandle}' publishing stopped");
                            OnConnectionStateChanged(ConnectionState.Disconnected);
                            offline = true;
                            offlineTimer.Restart();
                        }

                        // While offline the loop sleeps 5 s here plus 500 ms at the end, so the
                        // offline check runs about every 5.5 s.
                        Thread.Sleep(5000);
                    }
                    else if (offline)
                    {
                        Logger.Warn($"SubscriptionWorker '{ClientRequestHandle}' publishing started");
                        OnConnectionStateChanged(ConnectionState.Connected);
                        offline = false;
                        offlineTimer.Reset();
                        // Rebuilding the items and switching publishing on again are the same
                        // steps Start performs, so monitoring resumes with the current set of
                        // registered variables.
                        Unsubscribe();
                        Subscribe();
                        session.Subscriptions.First().PublishingEnabled = true;
                        session.Subscriptions.First().SetPublishingMode(true);
                    }

                    // offlineTimer only runs while offline, so this fires once an outage passes 30
                    // s. After a new session and subscription, offline is still set, so a later
                    // pass that no longer sees publishing stopped takes the resume branch above
                    // and subscribes the variables on the new subscription.
                    if (offlineTimer.ElapsedMilliseconds > 30000)
                    {
                        if (CreateSession())
                        {
                            if (CreateSubscription())
                            {
                                offlineTimer.Reset();
                            }
                            else
                            {
                                // Restart rather than Reset keeps the timer running, so the next
                                // attempt follows another 30 s later; the same holds when
                                // CreateSession fails.
                                offlineTimer.Restart();
                            }
                        }
                        else
                        {
                            offlineTimer.Restart();
                        }
                    }

                    Thread.Sleep(500);
                }
                catch (Exception exception)
                {
                    Logger.Error($"Client '{ClientRequestHandle}', subscriptionWorker exception '{exception.Message}'");
                    Thread.Sleep(5000);
                }
            }

            // Reached after Stop clears running. Variables still registered are only reported
            // here, not removed.
            Logger.Info($"Client '{ClientRequestHandle}', subscription worker thread: terminating gracefully, variables in subscription: {subscriptionVariables.Count}");
            if (subscriptionVariables.Count > 0)
            {
                Logger.Error($"Client '{ClientRequestHandle}', subscription worker thread: remaining variables: '{string.Join(", ", subscriptionVariables.Values)}'");
            }
        }

        /// <summary>
        /// Builds the client configuration in code rather than from a file. The application name
        /// and URIs are derived from name, Directory certificate stores sit under the base path,
        /// and transport quotas, client settings and trace output are set before validating. A
        /// failed validation surfaces as an exception to GetConfiguration.
        /// </summary>
        private ApplicationInstance CreateApplicationInstance(string name, bool autoAcceptUntrustedCertificates = false, string certificateStoreBasePath = @"%CommonApplicationData%\DASGIP\CertificateStores\")
        {
            var applicationInstance = new ApplicationInstance { ApplicationName = name, ApplicationType = ApplicationType.Client };

            applicationInstance.ApplicationConfiguration = new ApplicationConfiguration
            {
                ApplicationName = name,
                ApplicationType = ApplicationType.Client,
                ApplicationUri = "urn:localhost:" + name + "Client",
                ProductUri = "http://vendor.example/UA/" + name + "Client"
            };

            // The own certificate, trusted issuers, trusted peers and rejected certificates each
            // get a Directory store under the base path. The own certificate is found by a subject
            // name equal to the application name.
            applicationInstance.ApplicationConfiguration.SecurityConfiguration = new SecurityConfiguration
            {
                ApplicationCertificate = new CertificateIdentifier
                {
                    StoreType = @"Directory",
                    StorePath = certificateStoreBasePath + @"MachineDefault",
                    SubjectName = name
                },
                TrustedIssuerCertificates = new CertificateTrustList
                {
                    StoreType = @"Directory",
                    StorePath = certificateStoreBasePath + @"UA Certificate Authorities",
                },
                TrustedPeerCertificates = new CertificateTrustList
                {
                    StoreType = @"Directory",
                    StorePath = certificateStoreBasePath + @"UA Applications",
                },
                NonceLength = 32,
                RejectedCertificateStore = new CertificateStoreIdentifier()
                {
                    StoreType = @"Directory",
                    StorePath = certificateStoreBasePath + @"RejectedCertificates"
                },
                AutoAcceptUntrustedCertificates = autoAcceptUntrustedCertificates,
                RejectSHA1SignedCertificates = false,
                MinimumCertificateKeySize = 0
            };

            // Maps the net.tcp and net.pipe URI schemes to the named binding types.
            applicationInstance.ApplicationConfiguration.TransportConfigurations = new TransportConfigurationCollection
            {
                new TransportConfiguration { UriScheme = "net.tcp", TypeName = "Opc.Ua.Bindings.UaSoapXmlOverTcpBinding"},
                new TransportConfiguration { UriScheme = "net.pipe", TypeName = "Opc.Ua.Bindings.UaSoapXmlOverPipeBinding" }
            };

            // Sizes are in bytes and times in ms: 1048576 bytes (1 MiB) for strings, 4194304 bytes
            // (4 MiB) for byte strings and messages, a 120000 ms (two-minute) operation timeout, a
            // 300000 ms (five-minute) channel lifetime and a 3600000 ms (one-hour) security token
            // lifetime.
            applicationInstance.ApplicationConfiguration.TransportQuotas = new TransportQuotas
            {
                OperationTimeout = 120000,
                MaxStringLength = 1048576,
                MaxByteStringLength = 4194304,
                MaxArrayLength = 65535,
                MaxMessageSize = 4194304,
                MaxBufferSize = 65535,
                ChannelLifetime = 300000,
                SecurityTokenLifetime = 3600000
            };

            // 600000 ms gives a ten-minute default session timeout, which CreateSession logs next
            // to the timeout the session ends up with.
            applicationInstance.ApplicationConfiguration.ClientConfiguration = new ClientConfiguration
            {
                DefaultSessionTimeout = 600000
            };
            // The {0} placeholder in each well-known discovery URL stands for a host name.
            applicationInstance.ApplicationConfiguration.ClientConfiguration.WellKnownDiscoveryUrls.Add("opc.tcp://{0}:4840/UADiscovery");
            applicationInstance.ApplicationConfiguration.ClientConfiguration.WellKnownDiscoveryUrls.Add("http://{0}:52601/UADiscovery");
            applicationInstance.ApplicationConfiguration.ClientConfiguration.WellKnownDiscoveryUrls.Add("http://{0}/UADiscovery/Default.svc");
            applicationInstance.ApplicationConfiguration.ClientConfiguration.DiscoveryServers = null;
            // The endpoint cache file name includes name, so clients with different application
            // names keep separate files.
            applicationInstance.ApplicationConfiguration.ClientConfiguration.EndpointCacheFilePath = $"EvreRen.{name}.Client.Endpoints.xml";
            applicationInstance.ApplicationConfiguration.ClientConfiguration.MinSubscriptionLifetime = 10000;

            // Trace output goes to a per-application file under Logs, which is deleted when the
            // configuration loads.
            applicationInstance.ApplicationConfiguration.TraceConfiguration = new TraceConfiguration
            {
                OutputFilePath = $"Logs\\Opc.Ua.{name}Client.log.txt",
                DeleteOnLoad = true,
                TraceMasks = 515
            };

            applicationInstance.ApplicationConfiguration.DisableHiResClock = true;

            // Validate the configuration.
            applicationInstance.ApplicationConfiguration.Validate(ApplicationType.Client).Wait();

            return applicationInstance;
        }

        /// <summary>
        /// Creates and validates the configuration, checks the application instance certificate
        /// without prompting, stores the configuration, and attaches the auto-accept handler when
        /// requested. Any failure is logged with its inner message and stack trace and returns
        /// false, leaving the previous configuration in place.
        /// </summary>
        private bool GetConfiguration(string applicationName, bool autoAcceptUntrustedCertificates = false, string certificateStoreBasePath = null)
        {
            try
            {
                // Application Configuration.
                var app = CreateApplicationInstance(applicationName, autoAcceptUntrustedCertificates, certificateStoreBasePath);
                app.CheckApplicationInstanceCertificate(true, 0, 300).Wait();

                applicationConfiguration = app.ApplicationConfiguration;
                if (app.ApplicationConfiguration.SecurityConfiguration.AutoAcceptUntrustedCertificates)
                {
                    // The handler is attached to this configuration's validator, and Term detaches
                    // it from the same instance.
                    applicationConfiguration.CertificateValidator.CertificateValidation += CertificateValidatorCertificateValidation;
                }

                return true;
            }
            catch (Exception exception)
            {
                Logger.Error($"GetConfiguration, client:'{ClientRequestHandle}', exception, '{exception.Message}' '{exception.InnerException?.Message}' '{exception.StackTrace}'");
            }

            return false;
        }

        /// <summary>
        /// On Disconnected it raises a process alarm through RaiseEvent and marks every created
        /// variable not good, assigning each Value to itself so the Value setter runs again with
        /// the unchanged value. On Connected it raises a status event and refreshes all created
        /// variables with ReadSubscriptionValues(null). The doubled braces leave a literal {0} in
        /// the text, matching the single-entry argument array.
        /// </summary>
        private void MainSubscriptionOnConnectionStateChanged(ConnectionState connectionState)
        {
            try
            {
                switch (connectionState)
                {
                    case ConnectionState.Disconnected:
                        Logger.Error($"Client '{ClientRequestHandle}' disconnected");
                        RaiseEvent($"Client '{{0}}' disconnected", new object[] { ClientRequestHandle }, Level.SystemError, new Common.Guids(), ServerUrl + "/" + ClientRequestHandle, null, Domain.Field, EventType.ProcessAlarm);
                        foreach (var variable in variables.Values)
                        {
                            variable.QualityGood = false;

                            var temp = variable.Value;
                            variable.Value = temp;
                        }

                        break;
                    case ConnectionState.Connected:
                        Logger.Info($"Client '{ClientRequestHandle}' reconnected", ClientRequestHandle);
                        RaiseEvent($"Client '{{0}}' reconnected", new object[] { ClientRequestHandle }, Level.SystemInformation, new Common.Guids(), ServerUrl + "/" + ClientRequestHandle, null, Domain.Field, EventType.ProcessStatus);

                        ReadSubscriptionValues(null);
                        break;
                }
            }
            catch (Exception exception)
            {
                Logger.Error($"Main subscription '{ClientRequestHandle}' on connection state changed exception, {exception.Message}");
            }
        }

        private void MonitoredItemNotification(MonitoredItem monitoredItem, MonitoredItemNotificationEventArgs e)
        {
            try
            {
                if (session == null)
                {
                    return;
                }

                var notification = e.NotificationValue as MonitoredItemNotification;
            }
            catch (Exception exception)
            {
                Logger.Error($"Monitored item notification exception, '{ClientRequestHandle}' '{exception.Message}'");
            }
        }

        /// <summary>
        /// Requests aggregated history for one node over a time range, with resampleInterval as the
        /// processing interval. The aggregate name maps to the standard aggregate function NodeId.
        /// A stored continuation point for the name is sent; a bad status throws
        /// ServiceResultException, and otherwise the returned point is offered to
        /// continuationPoints.
        /// </summary>
        private void ReadHistoryProcessed(string name, DateTime startTime, DateTime endTime, double resampleInterval, string aggregateFunction)
        {
            var nodeId = new NodeId(CreateNodeName(name));

            var details = new ReadProcessedDetails
            {
                StartTime = startTime,
                EndTime = endTime,
                ProcessingInterval = resampleInterval
            };

            NodeId aggregateType = null;
            switch (aggregateFunction)
            {
                case "Interpolative":
                    aggregateType = ObjectIds.AggregateFunction_Interpolative;
                    break;
                case "TimeAverage":
                    aggregateType = ObjectIds.AggregateFunction_TimeAverage;
                    break;
                case "Average":
                    aggregateType = ObjectIds.AggregateFunction_Average;
                    break;
                case "Count":
                    aggregateType = ObjectIds.AggregateFunction_Count;
                    break;
                case "Maximum":
                    aggregateType = ObjectIds.AggregateFunction_Maximum;
                    break;
                case "Minimum":
                    aggregateType = ObjectIds.AggregateFunction_Minimum;
                    break;
                case "Total":
                    aggregateType = ObjectIds.AggregateFunction_Total;
                    break;
            }

            details.AggregateType.Add(aggregateType);

            var valueToRead = new HistoryReadValueId { NodeId = nodeId };

            if (continuationPoints.ContainsKey(name))
            {
                valueToRead.ContinuationPoint = continuationPoints[name];
            }

            var nodesToRead = new HistoryReadValueIdCollection { valueToRead };

            session.HistoryRead(
                null,
                new ExtensionObject(details),
                TimestampsToReturn.Source,
                false,
                nodesToRead,
                out var results,
                out var diagnosticInfos);

            ClientBase.ValidateResponse(results, nodesToRead);
            ClientBase.ValidateDiagnosticInfos(diagnosticInfos, nodesToRead);
            if (StatusCode.IsBad(results[0].StatusCode))
            {
                throw new ServiceResultException(results[0].StatusCode);
            }

            continuationPoints.TryAdd(name, results[0].ContinuationPoint);
        }

        /// <summary>
        /// Reads raw history for one node, or modified history when isReadModified is set. Bounds
        /// and count left null keep DateTime.MinValue and 0, which the history read details treat
        /// as unspecified and unlimited. It returns the DataValues of the HistoryData body, or null
        /// when the body is another type.
        /// </summary>
        private DataValueCollection ReadHistoryRaw(string name, bool isReadModified, bool returnBounds, DateTime? startTime, DateTime? endTime,
            uint? maxReturnValues)
        {
            var nodeId = new NodeId(CreateNodeName(name));

            var details = new ReadRawModifiedDetails
            {
                StartTime = DateTime.MinValue,
                EndTime = DateTime.MinValue,
                IsReadModified = isReadModified,
                NumValuesPerNode = 0,
                ReturnBounds = returnBounds
            };
            if (startTime != null)
            {
                details.StartTime = startTime.Value;
            }

            if (endTime != null)
            {
                details.EndTime = endTime.Value;
            }

            if (maxReturnValues != null)
            {
                details.NumValuesPerNode = maxReturnValues.Value;
            }

            var valueToRead = new HistoryReadValueId { NodeId = nodeId };

            // A point stored earlier under this name is sent, so the server continues that read
            // where it stopped.
            if (continuationPoints.ContainsKey(name))
            {
                valueToRead.ContinuationPoint = continuationPoints[name];
            }

            var nodesToRead = new HistoryReadValueIdCollection { valueToRead };

            // read all history.
            session.HistoryRead(
                null,
                new ExtensionObject(details),
                TimestampsToReturn.Server,
                false,
                nodesToRead,
                out var results,
                out var diagnosticInfos);

            ClientBase.ValidateResponse(results, nodesToRead);
            ClientBase.ValidateDiagnosticInfos(diagnosticInfos, nodesToRead);
            // A bad per-node status becomes a ServiceResultException, which LoadHistory catches
            // and turns into SetHistory(null).
            if (StatusCode.IsBad(results[0].StatusCode))
            {
                throw new ServiceResultException(results[0].StatusCode);
            }

            // TryAdd leaves an entry already stored for the name in place.
            continuationPoints.TryAdd(name, results[0].ContinuationPoint);
            return (results[0].HistoryData.Body as HistoryData)?.DataValues;
        }

        /// <summary>
        /// Reads the Value attribute of one node through the session; Read and GetProperties catch
        /// and filter the ServiceResultException it can throw.
        /// </summary>
        private DataValue ReadValue(NodeId nodeId)
        {
            return session.ReadValue(nodeId);
        }

        /// <summary>
        /// Reads several nodes in one request and returns their values in the order of nodes. The
        /// per-node validation results are not passed on, so callers only see the values.
        /// </summary>
        private List<object> ReadValues(IList<NodeId> nodes, IList<Type> types)
        {
            session.ReadValues(nodes, types, out var values, out var validations);
            return values;
        }

        private void ClientReconnectComplete(object sender, EventArgs e)
        {
            // if sender is not your current reconnect handler, this is a callback from an 
            // old reconnect attempt
            if (!ReferenceEquals(sender, reconnectHandler))
            {
                return;
            }

            // Takes over the session the handler restored, then disposes the handler, so a later
            // reconnect starts with a new one.
            session = reconnectHandler.Session;

            reconnectHandler.Dispose();
            reconnectHandler = null;
            Logger.Info($"Client keep alive '{ClientRequestHandle}', RECONNECTED");
        }

        /// <summary>
        /// Walks every data-change notification in a publish message. Each monitored item's client
        /// handle is mapped through monitoredVariables to its path, and every registered variable
        /// with that path gets the new server timestamp, quality and value, with the value set
        /// last. Handles with no entry, such as those of items removed by Unsubscribe, are skipped.
        /// </summary>
        private void SessionOnNotification(Session s, NotificationEventArgs notificationEventArgs)
        {
            foreach (ExtensionObject o in notificationEventArgs.NotificationMessage.NotificationData)
            {
                if (o.Body is DataChangeNotification dataChangeNotification)
                {
                    foreach (var item in dataChangeNotification.MonitoredItems)
                    {
                        if (monitoredVariables.TryGetValue(item.ClientHandle, out var relativeUrl))
                        {
                            // Distinct drops repeated references when the same IVariable was added
                            // more than once, so it is updated once per notification.
                            var updateVariables = subscriptionVariables.Values.Where(v => v.RelativeUrl == relativeUrl).Distinct();
                            foreach (var variable in updateVariables)
                            {
                                variable.Timestamp = item.Value.ServerTimestamp;
                                variable.Quality = DataValue.IsGood(item.Value) ? QualityType.good : DataValue.IsUncertain(item.Value) ? QualityType.uncertain : QualityType.bad;
                                variable.QualityGood = variable.Quality == QualityType.good;
                                variable.Value = item.Value.Value;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Creates one reporting MonitoredItem on the Value attribute for each distinct registered
        /// path, sampled at SamplingRate with QueueSize 0 and DiscardOldest. Each item is recorded
        /// in monitoredItems and monitoredVariables, then all items are sent to the server in one
        /// ApplyChanges. Unsubscribe should run first, because TryAdd keeps an existing entry for a
        /// path.
        /// </summary>
        private void Subscribe()
        {
            try
            {
                var subscription = session.Subscriptions.First();
                if (subscription != null)
                {
                    var relativeUrls = subscriptionVariables.Values.Select(v => v.RelativeUrl).Distinct().ToArray();
                    foreach (var relativeUrl in relativeUrls)
                    {
                        var item = new MonitoredItem(subscription.DefaultItem)
                        {
                            StartNodeId = new NodeId(CreateNodeName(relativeUrl)),
                            AttributeId = Attributes.Value,
                            DisplayName = relativeUrl,
                            MonitoringMode = MonitoringMode.Reporting,
                            SamplingInterval = SamplingRate,
                            QueueSize = 0,
                            DiscardOldest = true
                        };
                        monitoredItems.TryAdd(relativeUrl, item);
                        // The handle recorded here is the one that notifications carry, which is
                        // how SessionOnNotification finds the path.
                        monitoredVariables.TryAdd(item.ClientHandle, relativeUrl);
                    }

                    // All items go to the subscription in one call, and ApplyChanges creates them
                    // on the server in a single round trip.
                    subscription.AddItems(monitoredItems.Values);
                    subscription.ApplyChanges();
                    updateTimer.Reset();
                    Logger.Debug($"Client '{ClientRequestHandle}', subscription renewed, {subscriptionVariables.Count}({relativeUrls.Length})");
                }
                else
                {
                    Logger.Error($"Client '{ClientRequestHandle}', session not connected or subscription  not created!");
                }
            }
            catch (Exception exception)
            {
                Logger.Error($"Client '{ClientRequestHandle}' subscribe exception, '{exception.Message}'");
            }
        }

        /// <summary>
        /// Removes every monitored item from the first subscription, clears both maps and applies
        /// the change on the server; with no session or subscription it only logs. Registered
        /// variables in subscriptionVariables are kept, so Subscribe can rebuild the same set.
        /// </summary>
        private void Unsubscribe()
        {
            try
            {
                var subscription = session?.Subscriptions.FirstOrDefault();
                if (subscription != null)
                {
                    var items = subscription.MonitoredItems;
                    subscription.RemoveItems(items);
                    // The maps are cleared before ApplyChanges, so even if the server call throws,
                    // the next Subscribe starts from empty maps.
                    monitoredItems.Clear();
                    monitoredVariables.Clear();
                    subscription.ApplyChanges();
                }
                else
                {
                    Logger.Error($"Client, '{ClientRequestHandle}', session not connected or subscription not created!");
                }
            }
            catch (Exception exception)
            {
                Logger.Error($"Client '{ClientRequestHandle}', unsubscribe exception '{exception.Message}'");
            }
        }
    }
}
