/*
 * Implements an OPC XML DA client that talks SOAP 1.1 over a WCF channel and keeps local Variable
 * objects up to date. Init stores the connection settings, builds the service client, checks the
 * server with GetStatus and, unless the client only browses, creates the main subscription that
 * drives periodic reads. Read, Write, Browse, GetProperties and the subscription calls all share
 * the ServiceClient field and block on the async proxy with .Result; Read, Write, GetStatus and
 * GetProperties retry transport failures. Every variable from CreateVariable is kept in Variables
 * under its name, and ReadSubscriptionValues, Subscribe and the connection-state handler write
 * values, quality and timestamps back into those objects. Once a compressed JSON value has been
 * loaded into the static information cache, browsing and static property queries use that cache
 * instead of the server.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using EvreRen.Common;
using EvreRen.OPC.Client.Interfaces;
using EvreRen.PhysicalQuantity;
using Newtonsoft.Json;
using NLog;
using ServiceReference1;

namespace EvreRen.OPC.Client.XMLDANEW
{
    /// <inheritdoc />
    /// <summary>
    /// The XML DA client connects to an XML DA server and acts as a data consumer within the scope of the real-time SCADA like engine.
    /// It makes no difference if an XML DA variable is writable or readable, because it is still a variable after all.
    /// Connecting is not that difficult.  Get the XMLDAGateway URL, add it to the XMLDAClient config object, and call the
    /// Init method.  You will also might need an XML DA Authentication, which you do need apply to the config object as well.
    /// </summary>
    public class ClientXMLDANEWBase : IClientBase
    {
        /// <summary>
        /// Static information cache keyed by each entry's Path. It starts empty, and once it holds
        /// even one entry, all three Browse methods and the static part of GetProperties answer
        /// from it without asking the server. LoadStaticInformationCache fills it with TryAdd, so
        /// for a duplicate path the first entry wins.
        /// </summary>
        private readonly ConcurrentDictionary<string, CacheVariable> staticInformationCache = new ConcurrentDictionary<string, CacheVariable>();
        protected static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Name/value pairs that describe the server. Every successful GetStatus call clears and
        /// rebuilds them, and Information exposes this same list.
        /// </summary>
        private readonly List<Tuple<string, string>> information = new List<Tuple<string, string>>();
        /// <summary>
        /// The WCF proxy that every server request uses. It stays null until InitServiceClient
        /// runs, and each later InitServiceClient call aborts and replaces the existing instance.
        /// </summary>
        private ServiceClient sc;

        #region Event handling

        /// <summary>
        /// This eventhandler will be called by the subscription to check the connection state
        /// </summary>
        public event ConnectionStateChangedEventHandler ConnectionStateChanged;

        #endregion

        #region Properties

        /// <summary>
        /// A string we should specify to recognize XML DA request for a particular client in our calling application.
        /// </summary>
        public string ClientRequestHandle { get; set; }

        /// <summary>
        /// Retrieve information from the OPC XML DA server
        /// </summary>
        public List<Tuple<string, string>> Information => information;

        /// <summary>
        /// A string value that identifies the locale to be used for localized text returned from the server.
        /// If a null string is passed, the server default locale is used.
        /// </summary>
        public string LocaleID { get; set; }

        /// <summary>
        /// Every client has its main subscription, which is a receptacle for all the basic Variable objects that have been
        /// added to this single subscription.  You may have other subscriptions, but those must be managed by the external
        /// calling application.  The main client subscription has one important property which is quite important, and
        /// this is SubscriptionPingRate.  The SubscriptionPingRate can be varied according to the speed of our connection to
        /// the XML DA Gateway or the XML DA Server which will reflect itself in the XML response time.  We may increase the
        /// SubscriptionPingRate to compensate for a larger response time.
        /// </summary>
        public ISubscription MainSubscription { get; private set; }

        /// <summary>
        /// If we need to connect to our XML DA Gateway or XML DA Server using secure Windows user credentials instead
        /// of the anonymous gateway login, then we need to supply a non-null String type Password property.
        /// </summary>
        public string Password { get; private set; }

        /// <summary>
        /// The subscription sampling rate determines how frequently we get new data from our XML DA server or gateway (and
        /// also how frequently we put new data locally into our Variable Work Area buffer for its child Variables). So we can
        /// not say that it should be quite a rapid response time perhaps 1 seconds or less, or else our PLC program
        /// could very well lose data.  The upper limit is entirely dependent on the needs of the SCADA engine.  There is
        /// no specific reason we should do database actions or alarm checks at anything less than 1 second.  We might
        /// also need a huge amount of data so that we better make it at least 5 to 10 seconds to avoid default variable
        /// jitter in our PLC program.  This property is definitely one of the two most important properties.
        /// </summary>
        public int SamplingRate { get; set; }

        /// <summary>
        /// This second Subscription time is used for being sure that data sent back in the GetResponse from the server is
        /// refreshed at least this often in the case where no value changes occur. Subscriptions can be verified as being
        /// refreshed at least this often.  We need to put this number high, though, using at a minimum 10x the SamplingRate
        /// property.
        /// </summary>
        public int SubscriptionPingRate { get; set; }

        /// <summary>
        /// Set the url to our XML DA Gateway or XML DA Server. We must have one or the other to be a runnable XML DA client,
        /// but not both.
        /// If we are connecting to our XML DA Servers our url may be of form "http://127.0.0.1:80/OPCServerDemoDA/DAServer.asmx"
        /// (case is essential).
        /// </summary>
        public string ServerUrl { get; private set; }

        /// <summary>
        /// If we need to connect to our XML DA Gateway or XML DA Server using secure Windows user credentials instead
        /// of the anonymous gateway login, then we need to supply a non-null String type UserName property.
        /// </summary>
        public string UserName { get; protected set; }
        /// <summary>
        /// Init creates a new manager with an empty string argument. No other member of this class
        /// reads it.
        /// </summary>
        public Manager QuantityManager { get; set; }

        /// <summary>
        /// GetStatus sets this from its result, and Init forces it to true after a successful
        /// status check. The main subscription's connection-state handler then sets it to whether
        /// the new state is Connected.
        /// </summary>
        public bool IsOnline { get; set; }
        /// <summary>
        /// Init clears this at its start and sets it only when the initial status check fails.
        /// </summary>
        public string ErrorMessage { get; private set; }

        /// <summary>
        /// Counts the entries in Variables. That dictionary exists only after Init, so reading this
        /// earlier throws.
        /// </summary>
        public int NumberOfVariables => Variables.Count;
        /// <summary>
        /// Registry of every variable handed out by CreateVariable, keyed by the name it was
        /// created with. DeleteVariable looks entries up by RelativeUrl, and reads and subscription
        /// replies look them up by returned item name, so all three strings have to agree.
        /// </summary>
        protected Dictionary<string, IVariable> Variables { get; set; }

        #endregion

        #region IClient methods

        /// <summary>
        /// Raises ConnectionStateChanged for any subscribers. With no subscribers, the
        /// null-conditional invoke does nothing.
        /// </summary>
        public void OnConnectionStateChanged(ConnectionState connectionState)
        {
            ConnectionStateChanged?.Invoke(connectionState);
        }

        /// <summary>
        /// Create a variable.
        /// </summary>
        /// <param name="variable">Variable</param>
        public void AddVariable(IVariable variable)
        {
            // Delegates to the main subscription. Init creates that subscription only when
            // browseOnly is false and the status check succeeds; otherwise MainSubscription is
            // null and this call throws.
            MainSubscription.AddVariable(variable);
        }

        /// <summary>
        /// This is a sample convenience method to browse all the elements of the XML DA Server server namespace.
        /// It can return both the branches (referred to in her as top level dimensions or branches), and items.
        /// Usually, it is the item type elements that are most preferred for adding to a client data subscription
        /// as variables.
        /// </summary>
        public bool BrowseAll(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false)
        {
            // If LoadStaticInformationCache has stored any entry, the whole browse is answered
            // from local data and no request reaches the server.
            if (staticInformationCache.Count > 0)
            {
                return BrowseCache(relativeUrl, browseFilter.all, ref list, deep, suppressError);
            }

            // With an empty cache the server is asked directly, and Browse recurses into every
            // element that reports children when deep is true.
            return Browse(relativeUrl, browseFilter.all, ref list, deep, suppressError);
        }

        /// <summary>
        /// Browse only domains (branches and items)
        /// </summary>
        /// <param name="relativeUrl"></param>
        /// <param name="list"></param>
        /// <param name="deep"></param>
        /// <param name="suppressError"></param>
        /// <returns></returns>
        public bool BrowseDomains(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false)
        {
            // Same cache-first choice as BrowseAll. BrowseCache logs a path it cannot find at Info
            // level whatever suppressError says.
            if (staticInformationCache.Count > 0)
            {
                return BrowseCache(relativeUrl, browseFilter.branch, ref list, deep, false);
            }

            // On the server path the branch filter keeps elements that are not items, plus items
            // that have children, so an item with sub-elements counts as a domain.
            return Browse(relativeUrl, browseFilter.branch, ref list, deep, suppressError);
        }

        /// <summary>
        /// Browse only items
        /// </summary>
        /// <param name="relativeUrl"></param>
        /// <param name="list"></param>
        /// <param name="deep"></param>
        /// <param name="suppressError"></param>
        /// <returns></returns>
        public bool BrowseItems(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false)
        {
            // Cache-first, as in BrowseAll. On the cache path an entry counts as an item when its
            // Type is set.
            if (staticInformationCache.Count > 0)
            {
                return BrowseCache(relativeUrl, browseFilter.item, ref list, deep, false);
            }

            // On the server path only elements flagged IsItem are kept. Branches are still
            // descended into when deep is true, so nested items are found.
            return Browse(relativeUrl, browseFilter.item, ref list, deep, suppressError);
        }

        /// <summary>
        /// Returns the registered variable for name and creates it on first use. A new Variable
        /// loads both static and dynamic properties; if that fails the method returns null and
        /// registers nothing. For a name already registered, the same instance is returned after
        /// its dynamic properties are refreshed, or null if the refresh fails. Init must have run
        /// first, because Variables is created there.
        /// </summary>
        public IVariable CreateVariable(string name, bool suppressError = false)
        {
            IVariable variable;
            if (!Variables.ContainsKey(name))
            {
                variable = new Variable(this, name);
                // A failed property load drops the new variable before it is added to Variables. A
                // later call with the same name therefore starts again from scratch.
                if (!variable.GetProperties(PropertyValues.Both, suppressError))
                {
                    return null;
                }

                // first read
                if (variable.Value == null)
                {
                    // Fallback read when property loading left no value. The single-name Read
                    // never throws. If the server returned nothing, item2 stays a default ItemData
                    // and the variable gets its default value, timestamp and quality.
                    Read(name, out var item2);
                    variable.Value = item2.Value;
                    variable.Timestamp = item2.Timestamp;
                    variable.Quality = item2.Quality;
                    // QualityGood mirrors Quality so callers can test a single flag. Only
                    // QualityType.good counts as good.
                    variable.QualityGood = item2.Quality == QualityType.good;
                }

                // The ContainsKey check above guarantees the key is new here, so Add does not hit
                // a duplicate key.
                Variables.Add(name, variable);
                return variable;
            }

            Variables.TryGetValue(name, out variable);
            if (variable != null)
            {
                // For a known name only the dynamic properties are fetched again. Static
                // information loaded at creation is not requested a second time.
                return variable.GetProperties(PropertyValues.Dynamic, suppressError) ? variable : null;
            }

            return null;
        }

        /// <summary>
        /// A variable can not be deleted as long as it belongs to a subscription within this server.
        /// </summary>
        /// <param name="variable"></param>
        public void DeleteVariable(IVariable variable)
        {
            try
            {
                // Unknown variables are ignored. The lookup uses RelativeUrl, so it matches only
                // when the variable was registered under that exact string.
                if (!Variables.ContainsKey(variable.RelativeUrl))
                {
                    return;
                }

                // ReadSubscriptionValues looks each returned item name up in Variables. Removing a
                // variable the subscription still reads would make those lookups fail, so the
                // variable stays registered. Call RemoveVariable first, then DeleteVariable.
                if (!MainSubscription.ContainsVariable(variable))
                {
                    Variables.Remove(variable.RelativeUrl);
                }
                else
                {
                    Logger.Warn("Delete variable '" + variable.RelativeUrl + "', variable still in subscription");
                }
            }
            catch (Exception e)
            {
                // Any exception, including one from a null MainSubscription, is logged here and
                // not passed to the caller.
                Logger.Error("Delete variable '" + variable.RelativeUrl + "', exception '" + e.Message);
            }
        }

        /// <summary>
        /// Execute a method
        /// </summary>
        /// <param name="methodPath"></param>
        /// <param name="methodArguments"></param>
        public void ExecuteMethod(string methodPath, FunctionParameter[] methodArguments)
        {
            // Sends a method call as one batch write: a Begin flag, one item per argument named
            // methodPath plus "/" plus the argument name, then an End flag, in that order. For
            // example, methodPath "Pump/Start" with arguments Speed=5 and Mode=2 writes
            // Pump/Start/Begin=true, Pump/Start/Speed=5, Pump/Start/Mode=2 and Pump/Start/End=true
            // in one request. The boolean result of Write is dropped, so the caller sees a failure
            // only as an exception that Write rethrows.
            var methodPaths = new List<string> { methodPath + "/Begin" };
            var methodValues = new List<object> { true };
            // methodArguments must not be null. An empty array writes only the Begin and End
            // items.
            foreach (var a in methodArguments)
            {
                methodPaths.Add(methodPath + "/" + a.Name);
                methodValues.Add(a.Value);
            }

            methodPaths.Add(methodPath + "/End");
            methodValues.Add(true);
            Write(methodPaths.ToArray(), methodValues.ToArray());
        }

        /// <summary>
        /// Load the dynamic variable values cache
        /// </summary>
        /// <param name="names"></param>
        /// <returns></returns>
        public bool LoadDynamicValuesCache(List<string> names)
        {
            // Reports success without contacting the server or touching any cache.
            return true;
        }
        
        /// <summary>
        /// In case of a static cache this methods wil be called within the module init
        /// </summary>
        /// <param name="cacheVariablePath"></param>
        /// <param name="clear"></param>
        /// <param name="suppressError"></param>
        /// <returns></returns>
        public ConcurrentDictionary<string, CacheVariable> LoadStaticInformationCache(string cacheVariablePath, bool clear = false, bool suppressError = false)
        {
            // Reads one server variable whose value is a base64 string, decompresses it into a
            // JSON array of CacheVariable and merges the entries into the static cache keyed by
            // Path. On success it returns the cache dictionary itself, so later changes show
            // through the returned reference. If reading, decoding or parsing throws, the method
            // logs the exception and returns null, and any entries added before the failure stay
            // in the cache.
            try
            {
                if (clear)
                {
                    // Without clear, new entries are merged with the existing ones, and TryAdd
                    // keeps an entry whose path is already present.
                    staticInformationCache.Clear();
                }

                // The single-name Read never throws. If the server returned nothing, item.Value is
                // null, the ToString call below throws, and the catch turns that into a null
                // return.
                Read(cacheVariablePath, out var item, suppressError);
                // DecompressString expects a four-byte decompressed length followed by gzip data,
                // all base64 encoded.
                var json = DecompressString(item.Value.ToString());
                // JSON that deserializes to null makes the foreach below throw, which also ends in
                // the catch and a null return.
                var cacheVariables = JsonConvert.DeserializeObject<List<CacheVariable>>(json);
                foreach (var v in cacheVariables)
                {
                    staticInformationCache.TryAdd(v.Path, v);
                }

                return staticInformationCache;
            }
            catch (Exception e)
            {
                Logger.Error("GetCache, exception '" + e.Message + "'");
            }

            return null;
        }

        /// <summary>
        /// Get the properties of an item
        /// </summary>
        /// <param name="name"></param>
        /// <param name="properties"></param>
        /// <param name="kind"></param>
        /// <param name="suppressError"></param>
        /// <returns></returns>
        public bool GetProperties(string name, out List<PropertyData> properties, PropertyValues kind = PropertyValues.Both, bool suppressError = false)
        {
            // Builds the property list in two phases chosen by kind. The dynamic phase (Dynamic or
            // Both) reads the item once, adds Value, Quality and Timestamp, and returns false if
            // the value is null. The static phase (Static or Both) answers from the cache when the
            // cache is non-empty and holds name, and otherwise queries the server. Once the
            // dynamic phase has passed, the method returns true even when no static properties
            // were found.
            properties = new List<PropertyData>();

            if (kind == PropertyValues.Dynamic || kind == PropertyValues.Both)
            {
                // A failed or empty read leaves item.Value null, so the method returns false
                // before any static lookup is attempted.
                Read(name, out var item, false);
                if (item.Value != null)
                {
                    properties.Add(new PropertyData { ID = PropertyID.Value, Value = item.Value });
                    properties.Add(new PropertyData { ID = PropertyID.Quality, Value = item.Quality });
                    properties.Add(new PropertyData { ID = PropertyID.Timestamp, Value = item.Timestamp });
                }
                else
                {
                    return false;
                }
            }

            if (kind == PropertyValues.Static || kind == PropertyValues.Both)
            {
                if (staticInformationCache.Count > 0)
                {
                    if (staticInformationCache.ContainsKey(name))
                    {
                        staticInformationCache.TryGetValue(name, out var v);
                        // Any AccessRights value outside the three cases below is reported as the
                        // string Unknown.
                        var accessRights = "Unknown";
                        switch (v.AccessRights)
                        {
                            case CacheVariable.AccessRightsType.Readable:
                                accessRights = "readable";
                                break;
                            case CacheVariable.AccessRightsType.Writeable:
                                accessRights = "writable";
                                break;
                            case CacheVariable.AccessRightsType.ReadWriteable:
                                accessRights = "readWritable";
                                break;
                        }

                        // Access rights and description are always added. The optional fields that
                        // follow are added only when the cache entry has them, so the number of
                        // properties varies from entry to entry.
                        properties.Add(new PropertyData { ID = PropertyID.AccessRights, Value = accessRights });
                        properties.Add(new PropertyData { ID = PropertyID.Description, Value = v.Description });
                        if (v.MinEU != null)
                        {
                            properties.Add(new PropertyData { ID = PropertyID.LowEU, Value = v.MinEU });
                        }

                        if (v.MaxEU != null)
                        {
                            properties.Add(new PropertyData { ID = PropertyID.HighEU, Value = v.MaxEU });
                        }

                        if (v.FractionalDigits != null)
                        {
                            properties.Add(new PropertyData { ID = PropertyID.FractionalDigits, Value = v.FractionalDigits });
                        }

                        if (v.Info != null)
                        {
                            properties.Add(new PropertyData { ID = PropertyID.Information, Value = v.Info });
                        }

                        if (v.EU != null)
                        {
                            properties.Add(new PropertyData { ID = PropertyID.EngineeringUnits, Value = v.EU });
                        }

                        if (v.Quantity != null)
                        {
                            properties.Add(new PropertyData { ID = PropertyID.Quantity, Value = v.Quantity });
                        }

                        if (v.EUInfo != null)
                        {
                            properties.Add(new PropertyData { ID = PropertyID.EuInfo, Value = v.EUInfo });
                        }

                        // A cache hit returns here, so the server is never asked for static
                        // properties of a cached item.
                        return true;
                    }
                    else
                    {
                        // A cache miss is only logged at Info level and then falls through to the
                        // server query below.
                        Logger.Info("Item '" + name + "' not found in cache");
                    }
                }

                // This overload rethrows transport exceptions and sets the list to null when the
                // client handle does not match; the check below handles the null and empty cases.
                GetProperties(new[] { name }, out var opcItemProperties, false);

                // Only one name was requested, so only the first property list matters. The checks
                // cover a null list, an empty list and an item the server returned without
                // properties.
                if (opcItemProperties?.Count > 0 && opcItemProperties[0] != null)
                {
                    var property = opcItemProperties[0];
                    var tmp = new PropertyData[property.Length];
                    for (var i = 0; i < property.Length; i++)
                    {
                        tmp[i].Value = property[i].Value;
                        if (property[i].ResultID != null)
                        {
                            tmp[i].Result = property[i].ResultID.Name;
                        }

                        // If the server sends no property name, the ID stays Unknown. Otherwise
                        // names are parsed case-insensitively against PropertyID, so a server name
                        // such as accessRights maps to AccessRights.
                        PropertyID id = PropertyID.Unknown;
                        if (property[i].Name != null)
                        {
                            Enum.TryParse(property[i].Name.Name, true, out id);
                        }

                        tmp[i].ID = id;
                    }

                    // This assignment replaces the whole list built so far. When kind is Both,
                    // that includes the Value, Quality and Timestamp entries added by the dynamic
                    // phase.
                    properties = tmp.ToList();
                }
            }

            return true;
        }

        /// <inheritdoc />
        /// <summary>
        /// Get the status - since this realization only supports one server,
        /// it makes sense to call this method only once ... preferable after calling Initialize
        /// </summary>
        /// <param name="logInfo"></param>
        /// <returns></returns>
        public bool GetStatus(bool logInfo)
        {
            // Asks the server for its status up to three times, one second apart. On success it
            // logs the clock offset, optionally logs vendor details, rebuilds Information and
            // reports the server online. The result is also stored in IsOnline, so a failed call
            // marks the client offline. A wrong client handle in the reply is logged but still
            // counts as online.
            var isOnline = false;
            try
            {
                var beforeTime = DateTime.UtcNow;
                var retryCount = 0;
                GetStatusResponse1 response;

                do
                {
                    try
                    {
                        // beforeTime is reset on every attempt, so the offset computed below is
                        // measured against the attempt that actually got a reply.
                        beforeTime = DateTime.UtcNow;
                        response = sc.GetStatusAsync(
                                new GetStatus
                                {
                                    ClientRequestHandle = ClientRequestHandle,
                                    LocaleID = LocaleID
                                })
                            .Result;
                    }
                    catch (Exception e)
                    {
                        Logger.Warn(string.Format("GetStatus exception client:'{0}' message:'{1}' '{2}' '{3}'",
                            ClientRequestHandle, e.Message, e.InnerException?.Message, retryCount));
                        // Each failure waits one second before the next try. After the third
                        // failure the loop ends with response null, and the method reports
                        // offline.
                        Thread.Sleep(1000);
                        retryCount++;
                        response = null;
                    }
                } while (response == null && retryCount < 3);

                if (response != null)
                {
                    var replyBase = response.GetStatusResponse.GetStatusResult;
                    var serverStatus = response.GetStatusResponse.Status;
                    var time = replyBase.ReplyTime;
                    // The reply time is converted to UTC only when it is marked Local. Utc and
                    // Unspecified values are used as they are, even though beforeTime is always
                    // UTC.
                    if (time.Kind == DateTimeKind.Local)
                    {
                        time = time.ToUniversalTime();
                    }

                    // delta is the server reply time minus the client send time, including travel
                    // time. For example, a send at 10:00:00.000 UTC with a reply stamped
                    // 10:00:02.500 logs 00:00:02.5000000.
                    var delta = time - beforeTime;
                    Logger.Info(string.Format("Time difference between client and server: '{0}' '{1}' '{2}'", delta, beforeTime, time));

                    var buf = string.Empty;
                    if (serverStatus.SupportedLocaleIDs != null)
                    {
                        foreach (var s in serverStatus.SupportedLocaleIDs)
                        {
                            // A separator goes before every entry except the first, so the locales
                            // en and de become "en, de"; a null array leaves the text empty.
                            if (string.CompareOrdinal(buf, string.Empty) != 0)
                            {
                                buf += ", ";
                            }

                            buf += s;
                        }
                    }

                    var buf2 = string.Empty;
                    if (serverStatus.SupportedInterfaceVersions != null)
                    {
                        foreach (var interfaceVersion in serverStatus.SupportedInterfaceVersions)
                        {
                            // Interface versions are joined with a hyphen instead of a comma, so
                            // two versions a and b give "a-b".
                            if (string.CompareOrdinal(buf2, string.Empty) != 0)
                            {
                                buf2 += "-";
                            }

                            buf2 += interfaceVersion;
                        }
                    }

                    if (logInfo)
                    {
                        Logger.Info("Vendor: " + serverStatus.VendorInfo);
                        Logger.Info("Product version: " + serverStatus.ProductVersion);
                        Logger.Info("Status: " + serverStatus.StatusInfo);
                        Logger.Info("Interface versions: " + buf2);
                        Logger.Info("Locale IDs: " + buf);
                        Logger.Info("Revised locale ID: " + replyBase.RevisedLocaleID);
                        Logger.Info(string.Format("Server started at: {0:HH:mm:ss,fff}", serverStatus.StartTime));
                        Logger.Info(string.Format("Server state: {0}", replyBase.ServerState));
                    }

                    // Information always reflects the latest successful reply. A failed call
                    // returns before this point and leaves the previous contents in place.
                    information.Clear();
                    information.Add(new Tuple<string, string>("Vendor", serverStatus.VendorInfo));
                    information.Add(new Tuple<string, string>("Product version", serverStatus.ProductVersion));
                    information.Add(new Tuple<string, string>("Status", serverStatus.StatusInfo));
                    information.Add(new Tuple<string, string>("Interface versions", buf2));
                    information.Add(new Tuple<string, string>("Local IDs", buf));
                    information.Add(new Tuple<string, string>("Revised locale ID", replyBase.RevisedLocaleID));
                    // The "u" format gives the universal sortable pattern, a space-separated date
                    // and time ending in Z.
                    information.Add(new Tuple<string, string>("Server started", serverStatus.StartTime.ToString("u")));
                    information.Add(new Tuple<string, string>("Server state", replyBase.ServerState.ToString()));

                    // Appending string.Empty turns a null handle in the reply into an empty
                    // string, so it matches an empty ClientRequestHandle. A mismatch is only
                    // logged.
                    if (string.CompareOrdinal(replyBase.ClientRequestHandle + string.Empty, ClientRequestHandle) != 0)
                    {
                        Logger.Error("GetStatus, the returned client handle is wrong, client:'" + ClientRequestHandle +
                                     "'");
                    }

                    isOnline = true;
                }
            }
            catch (Exception ex)
            {
                // Exceptions raised outside the retry loop, for example from a reply missing
                // GetStatusResponse or Status, are logged here and reported as offline.
                Logger.Error("GetStatus exception client:'" + ClientRequestHandle + "' message:'" + ex.Message +
                             "' '" +
                             ex.InnerException?.Message + "'");
                isOnline = false;
            }

            IsOnline = isOnline;

            return isOnline;
        }

        /// <summary>
        /// This is the client init method. Call this method from the instantiating IDriver Init method.
        /// </summary>
        public virtual bool Init(
            string applicationName,                     // application name
            string serverUrl,                           // the server url
            string clientRequestHandle,                 // our client name
            string userName,                            // username
            string password,                            // password
            bool browseOnly = false,                    // browse only
            IEventHandling eventHandling = null,        // event handling 
            IHistoryDataHandling historyDataHandling = null, // history 
            SecurityMode securityMode = SecurityMode.None,
            SecurityPolicy securityPolicy = SecurityPolicy.None,
            AuthenticationMode authenticationMode = AuthenticationMode.Anonymous,
            string certificateFile = null,
            bool autoAcceptUntrustedCertificates = false,
            bool checkDomain = true
        )
        {
            // Sets up the client in a fixed order. The settings are stored first, because
            // InitServiceClient builds its endpoint from ServerUrl. The service client must exist
            // before GetStatus runs. The main subscription is created only after a successful
            // status check, and only when browseOnly is false. A false return leaves no main
            // subscription, so Start, AddVariable and RemoveVariable throw until a later Init
            // succeeds.
            Logger.Info("Initializing OPC XML DA client url: '" + serverUrl + "' name: '" + clientRequestHandle + "'");
            ErrorMessage = string.Empty;
            ServerUrl = serverUrl;
            ClientRequestHandle = clientRequestHandle;
            LocaleID = "en";
            UserName = userName;
            Password = password;
            // Start copies SamplingRate and SubscriptionPingRate into the main subscription.
            // Changing either property after Init therefore takes effect at the next Start.
            SamplingRate = 1000; // equivalent to the value of scanrate, the subscription scanrate is fixed depending on the vendor
            SubscriptionPingRate = 30000; // in V 3.0 the default
            // InitServiceClient opens the channel synchronously. It throws straight out of Init
            // when ServerUrl is not a valid absolute URI or the channel cannot be opened.
            InitServiceClient();
            // Variables is replaced on every Init, so calling Init again forgets every variable
            // created before.
            Variables = new Dictionary<string, IVariable>();
            // Get the server status
            if (!GetStatus(false))
            {
                // On failure Init returns before the main subscription and QuantityManager are
                // created.
                Logger.Error("Unable to connect to the remote server '" + serverUrl + "'");
                ErrorMessage = "Connect, unable to connect to the remote server, '" + serverUrl + "'";
                return false;
            }

            IsOnline = true;

            if (!browseOnly)
            {
                // A subscription left from an earlier Init is kept together with its handler, so
                // initializing again does not attach the handler a second time.
                if (MainSubscription == null)
                {
                    // Set up two datasets below here for ordinary OPC items ...
                    MainSubscription = new Subscription(this, "Main");
                    MainSubscription.ConnectionStateChanged += MainSubscriptionOnConnectionStateChanged;
                }
            }

            // QuantityManager is created only on the success path, after the optional
            // subscription.
            QuantityManager = new Manager(string.Empty);
            return true;
        }

        public void InitServiceClient()
        {
            // Builds a SOAP 1.1 channel from a BasicHttpBinding, swapping its first binding
            // element for a custom text encoder set to UTF-8 and text/xml, then opens the channel
            // and blocks until it is open. Any previous client is aborted and closed first, so
            // requests still running on it end.
            Logger.Warn("Initialize service client '" + ClientRequestHandle + "'");
            if (sc != null)
            {
                sc.Abort();
                sc.Close();
            }
            var binding = new BasicHttpBinding();
            var textBindingElement = new CustomTextMessageBindingElement("UTF-8", "text/xml", MessageVersion.Soap11);
            var bindingElementCollection = new CustomBinding(binding);
            // Element 0 is removed and the custom encoder is inserted at the same position,
            // leaving the remaining elements in their original order.
            bindingElementCollection.Elements.RemoveAt(0);
            bindingElementCollection.Elements.Insert(0, textBindingElement);
            var endpointAddress = new EndpointAddress(new Uri(ServerUrl), Array.Empty<AddressHeader>());
            sc = new ServiceClient(bindingElementCollection, endpointAddress);
            // Wait blocks the calling thread. An open failure surfaces from it wrapped in an
            // AggregateException.
            sc.OpenAsync().Wait();
        }

        /// <summary>
        /// Raise an event
        /// </summary>
        /// <param name="message"></param>
        /// <param name="arguments"></param>
        /// <param name="level"></param>
        /// <param name="identifiers"></param>
        /// <param name="logicalPath"></param>
        /// <param name="physicalPath"></param>
        /// <param name="domain"></param>
        /// <param name="eventType"></param>
        /// <param name="timestamp"></param>
        public virtual void RaiseEvent(string message, object[] arguments, Level level, Guids identifiers, string logicalPath = "", string physicalPath = "", Domain domain = Domain.IO, EventType eventType = EventType.Execute, DateTime timestamp = default(DateTime))
        {
        }

        /// <summary>
        /// Read a list of variables
        /// </summary>
        /// <param name="names"></param>
        /// <param name="values"></param>
        /// <param name="suppressError"></param>
        public void Read(string[] names, out List<ItemData> values, bool suppressError = false)
        {
            // Converts raw reply items into ItemData. A missing quality is treated as good, and
            // the numeric quality field is cast directly to QualityType. If every attempt of the
            // private Read failed, itemValues is empty and so is the result.
            Read(names, out List<ItemValue> itemValues, suppressError);
            values = itemValues.Select(value =>
            {
                var tempQuality = QualityType.good;
                if (value.Quality != null)
                {
                    tempQuality = (QualityType)value.Quality.QualityField;
                }

                return new ItemData
                {
                    Name = value.ItemName,
                    Value = value.Value,
                    Timestamp = value.Timestamp,
                    Quality = tempQuality
                };
            }).ToList();
        }

        /// <summary>
        /// Read one variable
        /// </summary>
        /// <param name="name"></param>
        /// <param name="value"></param>
        /// <param name="suppressError"></param>
        /// <returns></returns>
        public bool Read(string name, out ItemData value, bool suppressError = false)
        {
            // value starts as a default ItemData, so callers always get an object back. The method
            // returns true whenever the private Read does not throw, even for an empty reply or
            // after all retries failed. Only an exception, such as a reply with fewer items than
            // names, gives false. The returned ItemData never carries a Name.
            value = new ItemData();

            try
            {
                Read(new[] { name }, out List<ItemValue> values, suppressError);

                if (values != null)
                {
                    if (values.Count > 0)
                    {
                        QualityType quality = QualityType.good;
                        if (values[0].Quality != null)
                        {
                            quality = (QualityType)values[0].Quality.QualityField;
                        }

                        value = new ItemData
                        {
                            Value = values[0].Value,
                            Timestamp = values[0].Timestamp,
                            Quality = quality
                        };
                    }
                }

                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Load history values
        /// </summary>
        /// <param name="variable"></param>
        /// <param name="timeStampStart"></param>
        /// <param name="timeStampEnd"></param>
        /// <param name="thinOut"></param>
        public void ReadHistory(IVariable variable, DateTime? timeStampStart, DateTime? timeStampEnd, bool thinOut)
        {
            // we dont want this to slow down the user interface, so lets read the variables history values asynchronously
            Task.Factory.StartNew(() =>
            {
                // here we load the history from the remote server
                LoadHistory(variable, timeStampStart, timeStampEnd, thinOut);
            });
        }

        /// <summary>
        /// Read subscription data.
        /// A subscription object will be called by the timer mechanism in order to refresh the values within our subscriptions
        /// every time the subscription object interval time pops.  It will do this by calling the IClient object's
        /// "ReadSubscriptionValues" method and passing in the appropriate Variable name String array arguments.  We will also call this
        /// method directly from the XML DA sample Standard and Gateway read methods themselves.
        /// </summary>
        /// <param name="variables"></param>
        public void ReadSubscriptionValues(IEnumerable<IVariable> variables)
        {
            // Reads the given variables in one request, or every registered variable when the
            // argument is null, and copies the results into the Variables entries found by
            // returned item name. The timestamp is always updated, but value and quality only when
            // a value came back, so a null value keeps the old value and quality under a new
            // timestamp. A returned name missing from Variables throws, which is logged and stops
            // the remaining items.
            try
            {
                // The null-conditional chain yields null only when variables itself is null. An
                // empty sequence sends an empty request rather than reading every variable.
                var itemList = (variables?.Select(variable => variable.RelativeUrl))?.ToArray();
                if (itemList == null)
                {
                    itemList = Variables.Values.Select(variable => variable.RelativeUrl).ToArray();
                }

                Read(itemList, out List<ItemData> itemStates);

                foreach (var itemState in itemStates)
                {
                    var variable = Variables[itemState.Name];
                    // ToUniversalTime treats an Unspecified timestamp as local time and converts
                    // it accordingly.
                    variable.Timestamp = itemState.Timestamp.ToUniversalTime();
                    if (itemState.Value != null)
                    {
                        Variables[itemState.Name].Quality = itemState.Quality;
                        Variables[itemState.Name].QualityGood = itemState.Quality == QualityType.good;
                        Variables[itemState.Name].Value = itemState.Value;
                    }
                    else
                    {
                        Logger.Error("ReadSubscriptionValues item '" + itemState.Name + "' null");
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error("ReadSubscriptionValues, exception '" + ex.Message + "'");
            }
        }

        /// <summary>
        /// Remove a variable
        /// </summary>
        /// <param name="variable"></param>
        public void RemoveVariable(IVariable variable)
        {
            // Requires the main subscription. Removing a variable from it is what lets
            // DeleteVariable unregister the variable afterwards.
            MainSubscription.RemoveVariable(variable);
        }

        /// <summary>
        /// Start the client process, in this sample start the main subscription
        /// </summary>
        public void Start()
        {
            // The rates are copied into the subscription just before it starts, so the
            // subscription runs with whatever the properties hold at this moment. Throws when Init
            // ran in browse-only mode or failed.
            MainSubscription.SamplingRate = SamplingRate;
            MainSubscription.SubscriptionPingRate = SubscriptionPingRate;
            MainSubscription.Start();
        }

        /// <summary>
        /// Stop the client process and the subscription
        /// </summary>
        public void Stop()
        {
            // Does nothing when no main subscription exists, for example in browse-only mode.
            MainSubscription?.Stop();
        }

        /// <param name="names"></param>
        /// <param name="subscriptionPingRate"></param>
        /// <param name="samplingRate"></param>
        /// <param name="deadband"></param>
        /// <param name="enableBuffering"></param>
        /// <returns></returns>
        public string Subscribe(string[] names, int subscriptionPingRate, int samplingRate, float deadband, bool enableBuffering)
        {
            // Creates a server-side subscription for the named items and asks the server to return
            // their current values in the reply. Those values are copied into every registered
            // variable whose RelativeUrl equals the returned item name. Returns the server
            // subscription handle, or "Unknown" when the reply carries any error or a wrong client
            // handle. Any exception is logged and replaced by a new Exception that carries only a
            // fixed message.
            string res = null;

            var itemList = new SubscribeRequestItemList
            {
                Items = new SubscribeRequestItem[names.Length],
                RequestedSamplingRateSpecified = true,
                RequestedSamplingRate = samplingRate,
                DeadbandSpecified = Math.Abs(deadband) > float.Epsilon,
                Deadband = deadband,
                EnableBufferingSpecified = true,
                EnableBuffering = enableBuffering
            };
            var cnt = 0;
            foreach (var name in names)
            {
                // Every per-item override is marked unspecified, so each item uses the list-level
                // sampling rate, deadband and buffering set above.
                itemList.Items[cnt++] = new SubscribeRequestItem
                {
                    ClientItemHandle = null,
                    ItemPath = string.Empty,
                    ItemName = name,
                    RequestedSamplingRateSpecified = false,
                    RequestedSamplingRate = 0,
                    DeadbandSpecified = false,
                    Deadband = 0,
                    EnableBufferingSpecified = false,
                    EnableBuffering = false
                };
            }

            // Item times are not requested in this call, which is why the timestamp check further
            // down has to allow for missing times.
            var options = new RequestOptions
            {
                ReturnItemTime = false,
                ReturnErrorText = true,
                ReturnDiagnosticInfo = true,
                ReturnItemName = true,
                LocaleID = LocaleID,
                ClientRequestHandle = ClientRequestHandle
            };

            try
            {
                var response = sc.SubscribeAsync(
                        new Subscribe
                        {
                            ItemList = itemList,
                            ReturnValuesOnReply = true,
                            Options = options,
                            SubscriptionPingRate = subscriptionPingRate
                        })
                    .Result;
                if (response != null)
                {
                    var replyBase = response.SubscribeResponse.SubscribeResult;
                    var replyItemList = response.SubscribeResponse.RItemList;
                    var errors = response.SubscribeResponse.Errors;
                    // The handle is taken before the error checks, but any error below returns
                    // "Unknown" in its place.
                    res = response.SubscribeResponse.ServerSubHandle;
                    if (errors != null)
                    {
                        foreach (var error in errors)
                        {
                            if (error != null)
                            {
                                Logger.Error("Subscribe error, '" + ClientRequestHandle + "' '" + error.ID.Name +
                                             "' names:'" + string.Join(", ", names) + "'");
                                // A single non-null error among the results is enough to give up
                                // on the whole reply.
                                return "Unknown";
                            }
                        }
                    }

                    if (string.CompareOrdinal(replyBase.ClientRequestHandle + string.Empty, ClientRequestHandle) != 0)
                    {
                        Logger.Error("Subscribe error, the returned client handle is wrong, client:'" +
                                     ClientRequestHandle + "'");
                        return "Unknown";
                    }

                    // Reply items are matched to names by position. This assumes the server
                    // returns one item per requested name, in request order.
                    for (var i = 0; i < names.Length; i++)
                    {
                        var itemValue = replyItemList.Items[i].ItemValue;
                        // "ticky" variables may have been added by the delegate
                        foreach (var variable in Variables.Values.Where(v => v.RelativeUrl == itemValue.ItemName))
                        {
                            if (itemValue.Quality != null)
                            {
                                variable.Quality = (QualityType)itemValue.Quality.QualityField;
                                // QualityGood compares the raw quality bits with good, while
                                // Quality stores the cast value. A missing quality counts as good.
                                variable.QualityGood = itemValue.Quality.QualityField == qualityBits.good;
                            }
                            else
                            {
                                variable.Quality = QualityType.good;
                                variable.QualityGood = true;
                            }

                            // A timestamp of DateTime.MinValue means the reply carried none, and
                            // the variable keeps its previous timestamp.
                            if (itemValue.Timestamp != DateTime.MinValue)
                            {
                                variable.Timestamp = itemValue.Timestamp.ToUniversalTime();
                            }

                            variable.Value = itemValue.Value;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error("Subscribe exception client:'" + ClientRequestHandle + "' message:'" + ex.Message +
                             "' '" +
                             ex.InnerException?.Message + "'");
                throw new Exception("Subscribe ...");
            }

            return res;
        }

        /// <summary>
        /// Cancel the subscription a
        /// </summary>
        /// <param name="serverSubscriptionHandle"></param>
        public void SubscriptionCancel(string serverSubscriptionHandle)
        {
            // Cancels a server subscription by its handle. A null or empty handle returns without
            // sending a request. Any failure is logged and replaced by a new Exception that
            // carries only a fixed message.
            try
            {
                if (string.IsNullOrEmpty(serverSubscriptionHandle))
                {
                    return;
                }

                var requestHandle = ClientRequestHandle;
                var response = sc.SubscriptionCancelAsync(
                    new SubscriptionCancel
                    {
                        ClientRequestHandle = requestHandle,
                        ServerSubHandle = serverSubscriptionHandle
                    }).Result;
                if (string.CompareOrdinal(requestHandle + string.Empty, ClientRequestHandle) != 0)
                {
                    Logger.Error("Subscription cancel error '" + ClientRequestHandle +
                                 "', the returned client handle is wrong");
                }
            }
            catch (Exception ex)
            {
                Logger.Error("Subscription cancel exception client:'" + ClientRequestHandle + "' message:'" +
                             ex.Message +
                             "' '" + ex.InnerException?.Message + "'");
                throw new Exception("Subscription cancel...");
            }
        }

        /// <param name="serverSubHandles"></param>
        /// <param name="holdTime"></param>
        /// <param name="waitTime"></param>
        /// <param name="result"></param>
        /// <returns></returns>
        public List<ItemData[]> SubscriptionPolledRefresh(string[] serverSubHandles, uint holdTime, uint waitTime, out Subscription.Result result)
        {
            // Polls the given server subscriptions once and turns every non-null reply list into
            // an ItemData array, one array per list, in reply order. An empty result can mean that
            // nothing changed or that the poll failed, and only the result value tells these cases
            // apart.
            var data = new List<ItemData[]>();
            var subscribePolledRefreshReplyItemLists = SubscriptionPolledRefreshInt(serverSubHandles, holdTime, waitTime, out result);
            if (subscribePolledRefreshReplyItemLists != null)
            {
                foreach (var list in subscribePolledRefreshReplyItemLists)
                {
                    // Lists without an Items array are skipped, so the output can hold fewer
                    // arrays than the reply had lists.
                    if (list?.Items == null)
                    {
                        continue;
                    }

                    var b = new ItemData[list.Items.Length];
                    for (var i = 0; i < list.Items.Length; i++)
                    {
                        b[i].Name = list.Items[i].ItemName;
                        var opcQuality = list.Items[i].Quality;
                        if (opcQuality != null)
                        {
                            // A missing quality is taken as good, the same as in the other read
                            // paths.
                            b[i].Quality = (QualityType)opcQuality.QualityField;
                        }
                        else
                        {
                            b[i].Quality = QualityType.good;
                        }

                        b[i].Timestamp = list.Items[i].Timestamp;
                        b[i].Value = list.Items[i].Value;
                    }

                    data.Add(b);
                }
            }

            return data;
        }

        /// <summary>
        /// Update the user identity
        /// </summary>
        /// <param name="authenticationMode"></param>
        /// <param name="userName"></param>
        /// <param name="password"></param>
        /// <param name="certificateFile"></param>
        public void UpdateUserIdentity(AuthenticationMode authenticationMode, string userName, string password, string certificateFile = null)
        {
            // do nothing here
        }

        /// <summary>
        /// Called when the Client is destroyed...
        /// </summary>
        public virtual void Term()
        {
            // Needs a service client built by InitServiceClient. Afterwards every server call
            // fails until Init or InitServiceClient creates a new client.
            sc.Abort();
            sc.Close();
        }

        public override string ToString()
        {
            // Reads Variables, so this throws if Init has not run yet.
            return $@"Url:'{ServerUrl}' Variables:{Variables.Count}";
        }

        /// <summary>
        /// Write a value
        /// </summary>
        /// <param name="name"></param>
        /// <param name="value"></param>
        /// <param name="suppressError"></param>
        /// <returns></returns>
        public bool Write(string name, object value, bool suppressError = false)
        {
            // Wraps the single name and value into one-element arrays and returns the batch result
            // unchanged, including the effect of suppressError.
            var arr = new[] { name };

            return Write(arr, new[] { value }, suppressError);
        }

        /// <summary>
        /// Write a list of values to variables
        /// </summary>
        /// <param name="names"></param>
        /// <param name="values"></param>
        /// <param name="suppressError"></param>
        public bool Write(string[] names, object[] values, bool suppressError = false)
        {
            // Writes all values in one request, retrying transport failures up to three times one
            // second apart. ok becomes false when every attempt failed, when the reply lists any
            // error, or when the returned client handle differs. Exceptions raised while handling
            // the reply are logged and rethrown.
            var ok = true;
            var itemList = new WriteRequestItemList { Items = new ItemValue[names.Length] };
            // values is indexed by position in names, so it must be at least as long as names;
            // extra values are ignored.
            for (var i = 0; i < names.Length; i++)
            {
                // Each name is sent as a complete item name with an empty item path, the same as
                // in Read and GetProperties.
                itemList.Items[i] = new ItemValue
                {
                    ItemPath = string.Empty,
                    ItemName = names[i],
                    Value = values[i]
                };
            }

            var options = new RequestOptions
            {
                ReturnItemTime = true,
                ReturnItemName = true,
                ReturnErrorText = true,
                ReturnDiagnosticInfo = true,
                LocaleID = LocaleID,
                ClientRequestHandle = ClientRequestHandle
            };

            try
            {
                var retryCount = 0;
                WriteResponse1 response = null;

                do
                {
                    try
                    {
                        response = sc.WriteAsync(
                                new Write
                                {
                                    ItemList = itemList,
                                    Options = options,
                                    ReturnValuesOnReply = true
                                })
                            .Result;
                    }
                    catch (Exception e)
                    {
                        Logger.Warn(string.Format("Write exception client:'{0}' '{1}', " +
                                                  "message:'{2}' '{3}' '{4}' '{5}'",
                            ClientRequestHandle,
                            string.Join(", ", names), e.Message, e.InnerException?.Message, e.InnerException?.Message,
                            retryCount));
                        // Same retry spacing as Read and GetStatus. After the third failure
                        // response stays null and the loop ends.
                        Thread.Sleep(1000);
                        retryCount++;
                    }
                } while (response == null && retryCount < 3);

                // If all attempts fail, response stays null and ok is set to false.
                if (response == null)
                {
                    ok = false;
                }

                if (response != null)
                {
                    var replyBase = response.WriteResponse.WriteResult;
                    var replyItemList = response.WriteResponse.RItemList;
                    var errors = response.WriteResponse.Errors;

                    if (errors != null)
                    {
                        foreach (var error in errors)
                        {
                            if (error != null)
                            {
                                ok = false;
                                Logger.Error("Write error, '" + ClientRequestHandle +
                                             "' '" + error.ID.Name + "' '" +
                                             string.Join(", ", names) + "'");
                            }
                        }
                    }

                    if (string.CompareOrdinal(replyBase.ClientRequestHandle + string.Empty, ClientRequestHandle) != 0)
                    {
                        ok = false;
                        Logger.Error("Write, the returned client handle is wrong, client:'" +
                                     ClientRequestHandle + "' '" + string.Join(", ", names) + "'");
                    }

                    for (var i = 0; i < names.Length; i++)
                    {
                        var itemValue = replyItemList.Items[i];
                        if (itemValue.ResultID == null)
                        {
                            if (itemValue.Quality != null)
                            {
                                var itemValueResult = itemValue.Quality.QualityField.ToString();
                                var itemValueQuality = itemValue.Quality.LimitField.ToString();
                                var itemValueVendor =
                                    itemValue.Quality.VendorField.ToString(CultureInfo.InvariantCulture);
                            }

                            string temp;
                            if (itemValue.Value.GetType().IsArray)
                            {
                                var arr = (Array)itemValue.Value;
                                temp = string.Empty;
                                foreach (var s in arr)
                                {
                                    temp += $"{s}\r\n";
                                }

                                var temp2 = temp.Substring(0, temp.Length - 2);
                            }
                            else
                            {
                                temp = itemValue.Value.ToString();
                            }

                            var itemValueTimestamp = itemValue.Timestamp.ToString(CultureInfo.InvariantCulture);
                            if (itemValue.ValueTypeQualifier != null)
                            {
                                var itemValueType = itemValue.ValueTypeQualifier.Name;
                            }
                        }
                        else
                        {
                            var itemValueResultId = itemValue.ResultID.Name;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error("Write exception client:'" + ClientRequestHandle + "' '" + string.Join(", ", names) +
                             "', " + "message:'" + ex.Message + "' '" + ex.InnerException?.Message + "'");
                throw;
            }

            // Because the result is ok OR suppressError, passing suppressError true always returns
            // true unless an exception escapes. With suppressError false, a single reply error
            // gives false.
            return ok | suppressError;
        }

        /// <summary>
        /// Read a list of values
        /// </summary>
        /// <param name="names"></param>
        /// <param name="values"></param>
        public void ReadValues(string[] names, out object[] values)
        {
            // Keeps only the values, in reply order, and drops quality and timestamps. The array
            // is empty when every read attempt failed.
            Read(names, out List<ItemData> itemStates, false);
            values = itemStates.Select(i => i.Value).ToArray();
        }

        /// <summary>
        /// Load the history data
        /// </summary>
        /// <param name="variable"></param>
        /// <param name="timeStampStart"></param>
        /// <param name="timeStampEnd"></param>
        /// <param name="thinOut"></param>
        protected virtual void LoadHistory(IVariable variable, DateTime? timeStampStart, DateTime? timeStampEnd, bool thinOut)
        {
            // This implementation has no history source and gives the variable a null history. It
            // is virtual so a derived client can load real data; ReadHistory calls it on a
            // background task, so the caller never waits for it.
            Logger.Info("LoadHistory base");
            variable.SetHistory(null);
        }

        #endregion

        #region Event Handling

        protected void MainSubscriptionOnConnectionStateChanged(ConnectionState connectionState)
        {
            // Reacts to connection changes reported by the main subscription. IsOnline follows the
            // state, listeners are notified and an event is raised. On Disconnected every
            // registered variable is marked bad; on Connected all variables are read again at
            // once. Any other state only updates IsOnline. Exceptions are logged and not passed
            // back to the subscription.
            IsOnline = connectionState == ConnectionState.Connected;
            try
            {
                switch (connectionState)
                {
                    case ConnectionState.Disconnected:

                        OnConnectionStateChanged(ConnectionState.Disconnected);
                        Logger.Info("Client '" + ClientRequestHandle + "' handle '" + MainSubscription.ServerHandle + "' disconnected");
                        // RaiseEvent does nothing in this class, so only an override turns this
                        // call into a real event. The message has placeholders that are filled
                        // from the arguments array.
                        RaiseEvent("Client '{0}' handle '{1}' disconnected", new object[] { ClientRequestHandle, MainSubscription.ServerHandle }, Level.Error, new Guids(), ServerUrl + "/" + ClientRequestHandle, null, default(Domain), EvreRen.Common.EventType.Broken);

                        // if we connect we might have a device connection
                        foreach (var variable in Variables.Values)
                        {
                            // Variables keep their last values but are flagged bad, so consumers
                            // can see that the data is stale.
                            variable.Quality = QualityType.bad;
                            variable.QualityGood = false;
                            // Assigning Value to itself runs the Value setter once more after the
                            // quality change, while the stored value stays the same.
                            variable.Value = variable.Value;
                        }
                        break;
                    case ConnectionState.Connected:
                        OnConnectionStateChanged(ConnectionState.Connected);
                        Logger.Info("Client '" + ClientRequestHandle + "' reconnected");
                        RaiseEvent("Client '{0}' reconnected", new object[] { ClientRequestHandle }, Level.Information, new Guids(), ServerUrl + "/" + ClientRequestHandle, null, default(Domain), EvreRen.Common.EventType.Generic);
                        // Passing null reads every registered variable again, which replaces the
                        // bad qualities set while disconnected.
                        ReadSubscriptionValues(null);
                        break;
                }
            }
            catch (Exception e)
            {
                Logger.Error("Main subscription on connection state changed exception, " + e.Message);
            }
        }

        #endregion

        #region Private helpers

        private static string DecompressString(string value)
        {
            // Turns a base64 string into UTF-8 text. The data is a four-byte decompressed length
            // followed by gzip data. BitConverter reads the length in the machine's byte order;
            // for example, a prefix holding 1200 allocates a 1200-byte buffer.
            var gZipBuffer = Convert.FromBase64String(value);
            using (var memoryStream = new MemoryStream())
            {
                var dataLength = BitConverter.ToInt32(gZipBuffer, 0);
                // Only the bytes after the four-byte prefix go into the stream, and the position
                // is reset to 0 so decompression starts at the gzip header.
                memoryStream.Write(gZipBuffer, 4, gZipBuffer.Length - 4);

                var buffer = new byte[dataLength];

                memoryStream.Position = 0;
                using (var gZipStream = new GZipStream(memoryStream, CompressionMode.Decompress))
                {
                    var offset = 0;
                    int read;
                    // GZipStream.Read can return fewer bytes than requested, so the loop keeps
                    // reading until the buffer is full or the stream ends. If the stream ends
                    // early, the rest of the buffer stays zero and those zero bytes are decoded as
                    // well.
                    while (offset < buffer.Length && (read = gZipStream.Read(buffer, offset, buffer.Length - offset)) > 0)
                    {
                        offset += read;
                    }
                }

                return Encoding.UTF8.GetString(buffer);
            }
        }

        private bool Browse(string relativeUrl, browseFilter filter, ref List<string> list, bool deep = true, bool suppressError = false)
        {
            // Sends one Browse request for relativeUrl with no continuation point and at most 100
            // elements, and appends matching names to list. When deep is true it recurses into
            // each element with children, sharing the same list, so names come out depth-first
            // with each parent before its children. ok reflects only this level's errors, wrong
            // handle and exceptions, because the recursive calls' results are not combined into
            // it.
            var ok = true;
            string continuationPoint = null;
            var propertyString = string.Empty;

            try
            {
                var response = sc.BrowseAsync(
                    new Browse
                    {
                        BrowseFilter = filter,
                        ClientRequestHandle = ClientRequestHandle,
                        ContinuationPoint = continuationPoint,
                        ElementNameFilter = propertyString,
                        ItemName = relativeUrl,
                        ItemPath = string.Empty,
                        LocaleID = LocaleID,
                        PropertyNames = null,
                        MaxElementsReturned = 100,
                        VendorFilter = string.Empty,
                        ReturnAllProperties = false,
                        ReturnPropertyValues = false,
                        ReturnErrorText = true
                    }).Result;
                // A reply without BrowseResponse throws here and is caught below as a failed
                // browse.
                var replyBase = response.BrowseResponse.BrowseResult;
                var elements = response.BrowseResponse.Elements;
                var errors = response.BrowseResponse.Errors;
                var moreElements = response.BrowseResponse.MoreElements;

                if (errors != null)
                {
                    foreach (var error in errors)
                    {
                        if (error != null && !suppressError)
                        {
                            Logger.Error("Browse error: '" + error.ID.Name + "' client:'" + ClientRequestHandle + "' relative url:'" + relativeUrl + "'");
                            ok = false;
                        }
                    }
                }

                // When the server reports more elements, only the first reply's elements at this
                // level are listed, and the condition is just logged.
                if (moreElements && !suppressError)
                {
                    Logger.Error("Browse, the number of items on the server is greater than the maximum value to be returned, client:'" + ClientRequestHandle + "' relative url:'" + relativeUrl + "'");
                }
                // With suppressError set, a wrong client handle neither logs nor fails the browse.
                if (string.CompareOrdinal(replyBase.ClientRequestHandle + string.Empty, ClientRequestHandle) != 0 && !suppressError)
                {
                    Logger.Error("Browse, the returned client handle is wrong, client:'" + ClientRequestHandle + "' relative url:'" + relativeUrl + "'");
                    ok = false;
                }

                if (elements != null)
                {
                    foreach (var element in elements)
                    {
                        if (element != null)
                        {
                            switch (filter)
                            {
                                case browseFilter.all:
                                    list.Add(element.ItemName);
                                    break;
                                case browseFilter.branch:
                                    // && binds tighter than ||, so this reads !IsItem || (IsItem
                                    // && HasChildren).
                                    if (!element.IsItem || element.IsItem && element.HasChildren)
                                    {
                                        list.Add(element.ItemName);
                                    }

                                    break;
                                case browseFilter.item:
                                    if (element.IsItem)
                                    {
                                        list.Add(element.ItemName);
                                    }

                                    break;
                            }

                            // The recursion does not depend on the filter. With the item filter,
                            // branches are still descended into even though they are not added.
                            if (deep && element.HasChildren)
                            {
                                Browse(element.ItemName, filter, ref list, true, suppressError);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.Error("Browse exception client:'" + ClientRequestHandle + "' relative url:'" + relativeUrl +
                             "' message:'" + ex.Message + "' '" + ex.InnerException?.Message + "'");
                // An exception is caught at the level where it happens, so a failing sub-branch
                // does not stop the siblings of its parent.
                ok = false;
            }

            return ok;
        }

        private bool BrowseCache(string relativeUrl, browseFilter filter, ref List<string> list, bool deep = true, bool suppressError = false)
        {
            // Lists the cache entries whose ParentId equals the VariableId of the entry at
            // relativeUrl. Entries with a Type count as items, and entries without one count as
            // branches. Only branches are recursed into, and only when deep is true. A path
            // missing from the cache returns true with nothing added.
            var ok = true;
            try
            {
                if (staticInformationCache.ContainsKey(relativeUrl))
                {
                    staticInformationCache.TryGetValue(relativeUrl, out var variable);
                    // Each call scans every cache value, so a deep browse costs one full scan per
                    // branch visited.
                    foreach (var v in staticInformationCache.Values.Where(v => v.ParentId == variable.VariableId))
                    {
                        if (v.Type != null)
                        {
                            if (filter == browseFilter.all || filter == browseFilter.item)
                            {
                                list.Add(v.Path);
                            }
                        }
                        else
                        {
                            if (filter == browseFilter.all || filter == browseFilter.branch)
                            {
                                list.Add(v.Path);
                            }

                            if (deep)
                            {
                                BrowseCache(v.Path, filter, ref list);
                            }
                        }
                    }
                }
                else
                {
                    Logger.Info("Item '" + relativeUrl + "' not found in cache");
                }
            }
            catch (Exception e)
            {
                Logger.Error("Browse internal cache exception:" + e.Message);
                ok = false;
            }

            return ok;
        }

        private void GetProperties(string[] names, out List<ItemProperty[]> properties, bool suppressError = false)
        {
            // Requests every property, with values, for the given names, retrying transport
            // failures up to three times one second apart. On success properties holds one
            // ItemProperty array per returned list. A wrong client handle sets properties to null.
            // If every attempt fails, properties stays an empty list and nothing is thrown;
            // exceptions raised while handling the reply are logged and rethrown.
            properties = new List<ItemProperty[]>();
            var itemIds = new ItemIdentifier[names.Length];
            for (var i = 0; i < names.Length; i++)
            {
                // Each name is sent as a full item name with an empty item path.
                itemIds[i] = new ItemIdentifier
                {
                    ItemPath = string.Empty,
                    ItemName = names[i]
                };
            }

            try
            {
                var retryCount = 0;
                GetPropertiesResponse1 response;

                do
                {
                    try
                    {
                        response = sc.GetPropertiesAsync(
                            new GetProperties
                            {
                                ClientRequestHandle = ClientRequestHandle,
                                ItemIDs = itemIds,
                                ItemPath = string.Empty,
                                LocaleID = LocaleID,
                                PropertyNames = null,
                                ReturnAllProperties = true,
                                ReturnErrorText = true,
                                ReturnPropertyValues = true
                            }).Result;
                    }
                    catch (Exception e)
                    {
                        Logger.Warn(string.Format("GetProperties '{0}', '{1}', exception {2} '{3}' '{4}'",
                            ClientRequestHandle, string.Join(", ", names), e.Message, e.InnerException?.Message,
                            retryCount));
                        // After the third failed attempt response stays null, and the method
                        // returns with the empty list created above.
                        Thread.Sleep(1000);
                        retryCount++;
                        response = null;
                    }
                } while (response == null && retryCount < 3);

                if (response != null)
                {
                    var replyBase = response.GetPropertiesResponse.GetPropertiesResult;
                    var resultProperties = response.GetPropertiesResponse.PropertyLists;
                    var opcErrors = response.GetPropertiesResponse.Errors;

                    if (opcErrors != null)
                    {
                        foreach (var opcError in opcErrors)
                        {
                            if (opcError != null && !suppressError)
                            {
                                Logger.Error("GetProperties error '" + ClientRequestHandle + "', '" + opcError.ID.Name +
                                             "' '" +
                                             resultProperties[0].ItemName + "'");
                            }
                        }
                    }

                    if (string.CompareOrdinal(replyBase.ClientRequestHandle + string.Empty, ClientRequestHandle) != 0)
                    {
                        Logger.Error("GetProperties '" + ClientRequestHandle +
                                     "', the returned client handle is wrong");
                        properties = null;
                        return;
                    }

                    // sucess
                    properties.AddRange(resultProperties.Select(list => list.Properties));
                }
            }
            catch (Exception ex)
            {
                Logger.Error("GetProperties '" + ClientRequestHandle + "', '" + string.Join(", ", names) +
                             "', " + "exception " +
                             ex.Message + " '" + ex.InnerException?.Message + "'");
                throw;
            }
        }

        private void Read(string[] names, out List<ItemValue> values, bool suppressError = false)
        {
            // Sends one Read request for all names, asking for item names, item times, error text
            // and diagnostics. Transport failures are retried up to three times one second apart;
            // if all attempts fail, values stays empty and nothing is thrown. Server errors are
            // logged unless suppressError is set. A wrong client handle is only logged, and other
            // exceptions are logged and rethrown.
            values = new List<ItemValue>();
            var itemList = new ReadRequestItemList { Items = new ReadRequestItem[names.Length] };
            for (var i = 0; i < names.Length; i++)
            {
                itemList.Items[i] = new ReadRequestItem
                {
                    ItemPath = string.Empty,
                    ItemName = names[i],
                    MaxAgeSpecified = false
                };
            }

            var options = new RequestOptions
            {
                ReturnItemName = true,
                ReturnItemTime = true,
                ReturnErrorText = true,
                ReturnDiagnosticInfo = true,
                LocaleID = LocaleID,
                ClientRequestHandle = ClientRequestHandle
            };

            try
            {
                var retryCount = 0;
                ReadResponse1 response = null;

                do
                {
                    try
                    {
                        response = sc.ReadAsync(
                            new Read
                            {
                                ItemList = itemList,
                                Options = options
                            }).Result;
                    }
                    catch (Exception e)
                    {
                        Logger.Warn(string.Format("Read '{0}' '{1}', exception '{2}' '{3}' '{4}'",
                            ClientRequestHandle, string.Join(", ", names), e.Message, e.InnerException?.Message,
                            retryCount));
                        // The wait and the counter apply only to failed attempts; a successful
                        // first attempt ends the loop at once.
                        Thread.Sleep(1000);
                        retryCount++;
                    }
                } while (response == null && retryCount < 3);

                if (response != null)
                {
                    var replyBase = response.ReadResponse.ReadResult;
                    var replyItemList = response.ReadResponse.RItemList;
                    var errors = response.ReadResponse.Errors;

                    if (errors != null)
                    {
                        foreach (var error in errors)
                        {
                            if (error != null && !suppressError)
                            {
                                Logger.Error("Read OPC error '" + error.ID.Name + "' '" + error.Text + "' '" +
                                             string.Join(", ", names) + "'");
                            }
                        }
                    }

                    if (string.CompareOrdinal(replyBase.ClientRequestHandle + string.Empty, ClientRequestHandle) != 0)
                    {
                        Logger.Error("Read '" + ClientRequestHandle +
                                     "', the returned client handle is wrong '" + string.Join(", ", names) + "'");
                    }

                    // Reply items are taken by position, one per requested name. AddRange runs the
                    // projection at once, so a reply with fewer items than names throws here and
                    // the exception is rethrown below.
                    values.AddRange(names.Select((t, i) => replyItemList.Items[i]));
                }
            }
            catch (Exception ex)
            {
                Logger.Error("Read '" + ClientRequestHandle + "' '" + string.Join(", ", names) +
                             "', " + "exception " +
                             ex.Message + " '" + ex.InnerException?.Message + "'");
                throw;
            }
        }

        /// <summary>
        /// This method hides some difficult internal details of XML and actual XML Web service library usage by the C# language from the end-user developer.
        /// </summary>
        /// <param name="serverSubHandles"></param>
        /// <param name="holdTime"></param>
        /// <param name="waitTime"></param>
        /// <param name="result"></param>
        /// <returns></returns>
        private SubscribePolledRefreshReplyItemList[] SubscriptionPolledRefreshInt(string[] serverSubHandles, uint holdTime, uint waitTime, out Subscription.Result result)
        {
            // Polls the server subscriptions with up to two attempts and no pause between them,
            // and returns the raw reply lists. result starts as Success; it becomes
            // InvalidServerHandles when the server rejects handles, Error when both attempts
            // failed, or a web or unknown exception code from the handlers below. Reply errors and
            // a data buffer overflow are only logged and do not change result.
            result = Subscription.Result.Success;
            // Starts as an empty array, so the method returns a non-null array when no reply
            // arrives.
            var res = new SubscribePolledRefreshReplyItemList[] { };
            try
            {
                var options = new RequestOptions
                {
                    ReturnItemName = true,
                    ReturnItemTime = true,
                    ReturnErrorText = true,
                    ReturnDiagnosticInfo = true,
                    LocaleID = LocaleID,
                    ClientRequestHandle = ClientRequestHandle
                };
                // HoldTime is sent as an absolute time: the local clock at this line plus holdTime
                // milliseconds. For example, holdTime 500 gives a moment half a second after this
                // line ran.
                var holdTimeDt = DateTime.Now;
                const int n = 2;
                var i = 0;
                SubscriptionPolledRefreshResponse1 response = null;

                do
                {
                    try
                    {
                        // ReturnAllItems is false, so the reply carries only items the server
                        // reports as changed. waitTime is cast from uint to int in an unchecked
                        // context, so values above int.MaxValue become negative.
                        response = sc.SubscriptionPolledRefreshAsync(
                            new SubscriptionPolledRefresh
                            {
                                HoldTime = holdTimeDt.AddMilliseconds(holdTime),
                                HoldTimeSpecified = true,
                                Options = options,
                                ReturnAllItems = false,
                                ServerSubHandles = serverSubHandles,
                                WaitTime = (int)waitTime
                            }).Result;
                    }
                    catch (Exception e)
                    {
                        Logger.Warn(string.Format("SubscriptionPolledRefresh '{0}', exception, {1} '{2}' '{3}'",
                            ClientRequestHandle, e.Message, e.InnerException?.Message, i));
                        // Unlike Read and Write there is no pause here, so a failed poll is
                        // retried immediately.
                        i++;
                    }
                } while (response == null && i < n);

                if (response != null)
                {
                    var replyBase = response.SubscriptionPolledRefreshResponse.SubscriptionPolledRefreshResult;
                    var invalidServerSubHandles = response.SubscriptionPolledRefreshResponse.InvalidServerSubHandles;
                    // res takes the reply's list as it is, which may be null. The public
                    // SubscriptionPolledRefresh checks for null before using it.
                    res = response.SubscriptionPolledRefreshResponse.RItemList;
                    var errors = response.SubscriptionPolledRefreshResponse.Errors;
                    var dataBufferOverflow = response.SubscriptionPolledRefreshResponse.DataBufferOverflow;

                    if (errors != null)
                    {
                        foreach (var error in errors)
                        {
                            if (error != null)
                            {
                                Logger.Error("SubscriptionPolledRefresh OPC error " + error.ID.Name + " " + error.Text);
                            }
                        }
                    }

                    if (invalidServerSubHandles != null && invalidServerSubHandles.Length > 0)
                    {
                        // InvalidServerHandles replaces Success, and the checks below leave it
                        // unchanged.
                        result = Subscription.Result.InvalidServerHandles;
                        foreach (var t in invalidServerSubHandles)
                        {
                            Logger.Error("SubscriptionPolledRefresh '" + ClientRequestHandle + "', server handle '" +
                                         t + "' invalid");
                        }
                    }

                    if (dataBufferOverflow)
                    {
                        Logger.Error("SubscriptionPolledRefresh '" + ClientRequestHandle +
                                     "', server data buffer overflow");
                    }

                    if (string.CompareOrdinal(replyBase.ClientRequestHandle + string.Empty, ClientRequestHandle) != 0)
                    {
                        Logger.Error("SubscriptionPolledRefresh '" + ClientRequestHandle +
                                     "', returned client handle is wrong");
                    }
                }
                else
                {
                    // No reply after both attempts is reported as a generic Error, while the
                    // result list stays empty.
                    result = Subscription.Result.Error;
                }
            }
            catch (WebException webException)
            {
                Logger.Error("SubscriptionPolledRefresh '" + ClientRequestHandle + "', web exception, " +
                             webException.Message);

                // ConnectFailure and Timeout get their own result codes, and every other web
                // status becomes UnknownWebException.
                switch (webException.Status)
                {
                    case WebExceptionStatus.ConnectFailure:
                        result = Subscription.Result.ConnectFailure;
                        break;
                    case WebExceptionStatus.Timeout:
                        result = Subscription.Result.Timeout;
                        break;
                    default:
                        result = Subscription.Result.UnknownWebException;
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.Error("SubscriptionPolledRefresh '" + ClientRequestHandle + "', exception, " + ex.Message +
                             " '" + ex.InnerException?.Message + "'");
                // Any other exception becomes UnknownException, and the list returned is whatever
                // res held when the exception occurred.
                result = Subscription.Result.UnknownException;
                Logger.Error($"Result {result}");
            }

            return res;
        }
        #endregion
    }
}
