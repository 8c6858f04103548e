using NLog;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using TitaniumAS.Opc.Client.Common;
using TitaniumAS.Opc.Client.Da;
using TitaniumAS.Opc.Client.Da.Browsing;
using EvreRen.Common;
using EvreRen.OPC.Client.Interfaces;
using Newtonsoft.Json;
using EvreRen.OPC.Client;
using EvreRen.OPC.Client.XMLDA;
using EvreRen.OPC.Client.XMLDA.Proxy;
using EvreRen.PhysicalQuantity;
using static EvreRen.OPC.Client.Interfaces.SubscriptionBase;

namespace EvreRen.OPC.Client.DA
{
  public class ClientDABase : IClientBase
  {
    #region Private Attributes

    private const string DelimiterPlaceHolder = "[PLACEHOLDER]";

    private readonly ConcurrentDictionary<string, CacheVariable> staticInformationCache = 
      new ConcurrentDictionary<string, CacheVariable>();

    private readonly List<PropertyID> propertyIds = new List<PropertyID>
    {
      PropertyID.DataType,
      PropertyID.Value,
      PropertyID.Quality,
      PropertyID.Timestamp,
      PropertyID.AccessRights,
      PropertyID.EuType,
      PropertyID.EuInfo,
      PropertyID.EngineeringUnits,
      PropertyID.Description,
      PropertyID.HighEU,
      PropertyID.LowEU,
      PropertyID.FractionalDigits,
      PropertyID.Information
    };

    private readonly ConcurrentQueue<OpcDaItemValue[]> queue = new ConcurrentQueue<OpcDaItemValue[]>();

    OpcDaBrowserAuto browser;

    OpcDaGroup subscriptionGroup;

    OpcDaServer server;

    #endregion

    #region Construction

    public ClientDABase()
    {
    }

    #endregion

    #region IClientBase Events

    /// <summary>
    /// The connection state has been changed
    /// </summary>
    public event ConnectionStateChangedEventHandler ConnectionStateChanged;

    #endregion

    #region IClientBase Properties

    /// <summary>
    /// The handle of the client
    /// </summary>
    public string ClientRequestHandle { get; set; }

    /// <summary>
    /// Local id
    /// </summary>
    public string LocaleID { get; set; }

    /// <summary>
    /// If true the client is connected to the remote OPC server
    /// </summary>
    public bool IsOnline => server?.IsConnected ?? false;

    /// <summary>
    /// The last error message set
    /// </summary>
    public string ErrorMessage { get; private set; }

    /// <summary>
    /// The number of variables in the client
    /// </summary>
    public int NumberOfVariables => Variables.Count;

    /// <summary>
    /// The main subscription, read only
    /// </summary>
    public ISubscription MainSubscription { get; private set; }

    /// <summary>
    /// The password of the client
    /// </summary>
    public string Password { get; private set; }

    /// <summary>
    /// The sampling rate
    /// </summary>
    public int SamplingRate { get; set; }

    /// <summary>
    /// The remote server uri
    /// </summary>
    public string ServerUrl { get; set; }

    /// <summary>
    /// The subscription refresh rate
    /// </summary>
    public int SubscriptionPingRate { get; set; }

    /// <summary>
    /// The username for schannel authentication
    /// </summary>
    public string UserName { get; protected set; }

    /// <summary>
    /// The variable lookup browse table
    /// </summary>
    public Dictionary<string, string> Lookup { get; set; }

    /// <summary>
    /// The variables of the client
    /// </summary>
    protected Dictionary<string, IVariable> Variables { get; set; }

    /// <summary>
    /// The default quantity manager in case variables have not been setup
    /// </summary>
    public Manager QuantityManager { get; set; }

    #endregion

    #region IClientBase Methods

    /// <summary>
    /// Translate DA quality to quality type
    /// </summary>
    /// <param name="qualityStatus">The DA quality</param>
    /// <returns>The quality Type</returns>
    public static QualityType DaQualityStatusToQualityType(OpcDaQualityStatus qualityStatus)
    {
      switch (qualityStatus)
      {
        case OpcDaQualityStatus.Good:
          return QualityType.good;
        case OpcDaQualityStatus.Bad:
          return QualityType.bad;
        case OpcDaQualityStatus.BadConfigurationError:
          return QualityType.badConfigurationError;
        case OpcDaQualityStatus.BadNotConnected:
          return QualityType.badNotConnected;
        case OpcDaQualityStatus.BadDeviceFailure:
          return QualityType.badDeviceFailure;
        case OpcDaQualityStatus.BadSensorFailure:
          return QualityType.badSensorFailure;
        case OpcDaQualityStatus.BadLastKnownValue:
          return QualityType.badLastKnownValue;
        case OpcDaQualityStatus.BadCommFailure:
          return QualityType.badCommFailure;
        case OpcDaQualityStatus.BadOutOfService:
          return QualityType.badOutOfService;
        case OpcDaQualityStatus.BadWaitingForInitialData:
          return QualityType.badWaitingForInitialData;
        case OpcDaQualityStatus.Uncertain:
          return QualityType.uncertain;
        case OpcDaQualityStatus.UncertainLastUsableValue:
          return QualityType.uncertainLastUsableValue;
        case OpcDaQualityStatus.UncertainSensorNotAccurate:
          return QualityType.uncertainSensorNotAccurate;
        case OpcDaQualityStatus.UncertainEUExceeded:
          return QualityType.uncertainEUExceeded;
        case OpcDaQualityStatus.UncertainSubNormal:
          return QualityType.uncertainSubNormal;
        case OpcDaQualityStatus.GoodLocalOverride:
          return QualityType.goodLocalOverride;
        // Any status not listed, including new ones, is reported as bad.
        default:
          return QualityType.bad;
      }
    }

    /// <summary>
    /// Raise the connection state changed event
    /// </summary>
    /// <param name="connectionState"></param>
    public void OnConnectionStateChanged(ConnectionState connectionState)
    {
      ConnectionStateChanged?.Invoke(connectionState);
    }

    /// <summary>
    /// Add a variable to the client. Ignored if the variable has already been added
    /// </summary>
    /// <param name="variable">The variable</param>
    public void AddVariable(IVariable variable)
    {
      MainSubscription.AddVariable(variable);
    }

    /// <summary>
    ///  Browse the given path
    /// </summary>
    /// <param name="relativeUrl">The path, for example '/Boilers' or null or string.empty for the root</param>
    /// <param name="list">Pass a empty or null, the relative paths found will be returned in this list</param>
    /// <param name="deep">True to browse down all subtrees</param>
    /// <param name="suppressError">TRUE to not log exceptions as error</param>
    /// <returns>True on success</returns>
    public bool BrowseAll(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false)
    {
      // Once a static cache is loaded, every browse is answered from it and never from the server.
      if (staticInformationCache.Count > 0)
      {
        return BrowseCache(relativeUrl, browseFilter.all, ref list, deep, suppressError);
      }

      // An unknown path returns false, like the branch and item browses. Null or an empty
      // string browses the root.
      if (Lookup.TryGetValue(relativeUrl ?? string.Empty, out var itemId))
      {
        return Browse(itemId, browseFilter.all, ref list, deep, suppressError);
      }

      return false;
    }

    /// <summary>
    ///  Browse the given path
    /// </summary>
    /// <param name="relativeUrl">The path, for example '/Boilers' or null or string.empty for the root</param>
    /// <param name="list">Pass a empty or null, the relative paths found will be returned in this list</param>
    /// <param name="deep">True to browse down all subtrees</param>
    /// <param name="suppressError">TRUE to not log exceptions as error</param>
    /// <returns>True on success</returns>
    public bool BrowseDomains(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false)
    {
      if (staticInformationCache.Count > 0)
      {
        return BrowseCache(relativeUrl, browseFilter.branch, ref list, deep, suppressError);
      }

      // A null path is treated as the empty string, which is the root.
      if (Lookup.TryGetValue(relativeUrl ?? string.Empty, out var itemId))
      {
        return Browse(itemId, browseFilter.branch, ref list, deep, suppressError);
      }

      return false;
    }

    /// <summary>
    ///  Browse the given path
    /// </summary>
    /// <param name="relativeUrl">The path, for example '/Boilers' or null or string.empty for the root</param>
    /// <param name="list">Pass a empty or null, the relative paths found will be returned in this list</param>
    /// <param name="deep">True to browse down all subtrees</param>
    /// <param name="suppressError">TRUE to not log exceptions as error</param>
    /// <returns>True on success</returns>
    public bool BrowseItems(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false)
    {
      if (staticInformationCache.Count > 0)
      {
        return BrowseCache(relativeUrl, browseFilter.item, ref list, deep, suppressError);
      }

      if (Lookup.TryGetValue(relativeUrl ?? string.Empty, out var itemId))
      {
        return Browse(itemId, browseFilter.item, ref list, deep, suppressError);
      }

      return false;
    }

    /// <summary>
    /// Create a variable and add it to the client, if the variable already exists it will return the variable
    /// </summary>
    /// <param name="name">The variable name or relative path</param>
    /// <param name="suppressError">True means an errors is not logged</param>
    /// <returns>The variable or null on error</returns>
    public IVariable CreateVariable(string name, bool suppressError = false)
    {
      IVariable variable;
      // A new variable is stored only if its full property load succeeds. An existing variable
      // only refreshes its dynamic properties.
      if (!Variables.ContainsKey(name))
      {
        variable = new Variable(this, name);
        if (variable.GetProperties(PropertyValues.Both, suppressError))
        {
          Variables.Add(name, variable);
          return variable;
        }

        return null;
      }

      Variables.TryGetValue(name, out variable); 
      //  Updates properties if not done
      if (variable != null && variable.GetProperties(PropertyValues.Dynamic, suppressError))
      {
        return variable;
      }

      return null;
    }

    /// <summary>
    /// Deletes a variable from the server. Succeeds even if the variable has not been added.
    /// </summary>
    /// <param name="variable">The variable</param>
    public void DeleteVariable(IVariable variable)
    {
      try
      {
        // A variable still in the main subscription is kept, and only a warning is logged. It must
        // be removed from the subscription first.
        if (Variables.ContainsKey(variable.RelativeUrl))
        {
          if (!MainSubscription.ContainsVariable(variable))
          {
            Variables.Remove(variable.RelativeUrl);
          }
          else
          {
            Logger.Warn($"Delete variable '{variable.RelativeUrl}', variable still in subscription");
          }
        }
      }
      catch (Exception ex)
      {
        Logger.Error($"Delete variable,  '{variable.RelativeUrl}' '{ClientRequestHandle}' exception '{ex.Message}");
      }
    }

    /// <summary>
    /// Execute the method
    /// </summary>
    /// <param name="methodPath">The path to the function begin, end, etc</param>
    /// <param name="methodArguments">The function parameters</param>
    public void ExecuteMethod(string methodPath, FunctionParameter[] methodArguments)
    {
      // Writes Begin=true, then each argument, then End=true, all in one Write call. The order in
      // the arrays keeps Begin first and End last.
      var names = new List<string> { methodPath + "/Begin" };
      var values = new List<object> { true };

      foreach (var functionParameter in methodArguments)
      {
        names.Add(methodPath + "/" + functionParameter.Name);
        values.Add(functionParameter.Value);
      }

      names.Add(methodPath + "/End");
      values.Add(true);

      Write(names.ToArray(), values.ToArray());
    }
    
    /// <summary>
    /// Load the cache with dynamic values
    /// </summary>
    /// <param name="names">The variables to load</param>
    /// <returns>True on success</returns>
    public bool LoadDynamicValuesCache(List<string> names)
    {
      return true;
    }

    /// <summary>
    /// Load the static variable information cache
    /// </summary>
    /// <param name="cacheVariablePath">The variable name for the cache</param>
    /// <param name="clear">Clear the cache before adding</param>
    /// <param name="suppressError">True means an errors is not logged</param>
    /// <returns>A concurrent dictionary of cache variables</returns>
    public ConcurrentDictionary<string, CacheVariable> LoadStaticInformationCache(
      string cacheVariablePath,
      bool clear = false,
      bool suppressError = false)
    {
      try
      {
        if (clear)
        {
          staticInformationCache.Clear();
        }

        ItemData value;
        // Read's return value is not checked. For an unknown path, value is the default ItemData,
        // so value.Value fails and the catch returns null.
        Read(cacheVariablePath, out value);

        // The cache variable must hold a base64 string of length-prefixed gzip JSON, the format
        // DecompressString reads. A null deserialization result makes the foreach throw, and the
        // catch then returns null.
        var cacheVariables = JsonConvert.DeserializeObject<List<CacheVariable>>(
          DecompressString(value.Value.ToString()));
        foreach (var cacheVariable in cacheVariables)
        {
          // TryAdd keeps the first entry for a path. Without clear, entries already in the cache
          // are not replaced by reloaded ones.
          staticInformationCache.TryAdd(cacheVariable.Path, cacheVariable);
        }

        return staticInformationCache;
      }
      catch (Exception ex)
      {
        Logger.Error($"GetCache, '{ClientRequestHandle}' exception '{ex.Message}'");
      }

      return null;
    }

    /// <summary>
    /// Get the properties
    /// </summary>
    /// <param name="name">The variable name or path</param>
    /// <param name="properties">The properties collection to update</param>
    /// <param name="kind">The kind of properties to lookup</param>
    /// <param name="suppressError">True means an error is not logged</param>
    /// <returns>True on success</returns>
    public bool GetProperties(string name, out List<PropertyData> properties, PropertyValues kind,
      bool suppressError = false)
    {
      properties = new List<PropertyData>();
      try
      {
        if (Lookup.ContainsKey(name))
        {
          var relativeUrl = Lookup[name];

          // Asks for every property in propertyIds, whatever the kind argument says.
          var queryAll = new OpcDaPropertiesQuery(true, propertyIds.Select(p => (int) p).ToArray());
          var result = browser.GetProperties(new[] {relativeUrl}, queryAll);
          foreach (var itemProperties in result)
          {
            // Properties the server reports as failed are left out silently, so the list can be
            // shorter than propertyIds.
            foreach (var property in itemProperties.Properties.Where(p => p.ErrorId.Succeeded))
            {
              var data = new PropertyData
              {
                Value = property.Value,
                ID = (PropertyID) property.PropertyId
              };

              properties.Add(data);
            }
          }

          return true;
        }
        return false;
      }
      catch (Exception ex)
      {
        Logger.Error($"GetProperties, '{ClientRequestHandle}', exception '{ex.Message}'");
        return false;
      }
    }

    /// <summary>
    /// Load the server status from the remote server
    /// </summary>
    /// <param name="logInfo">If set to 'true' the result is logged</param>
    /// <returns>True on success</returns>
    public bool GetStatus(bool logInfo)
    {
      // acquire current server status
      var status = server.GetStatus();

      // log information about the server status
      if (logInfo)
      {
        Logger.Info("Vendor info: {0}", status.VendorInfo);
        Logger.Info("Product version: {0}", status.Version);
        Logger.Info("Status info: {0}", status.ServerState);
        Logger.Info("Server started at: {0:HH:mm:ss,fff}", status.StartTime);
        Logger.Info("Server current time: {0:HH:mm:ss,fff}", status.CurrentTime);
      }

      Information.Clear();

      Information.Add(new Tuple<string, string>("Vendor", status.VendorInfo));
      Information.Add(new Tuple<string, string>("Product version", status.Version.ToString()));
      Information.Add(new Tuple<string, string>("Status", status.ServerState.ToString()));
      Information.Add(new Tuple<string, string>("Server started", status.StartTime.ToString("u")));
      Information.Add(new Tuple<string, string>("Server current time", status.CurrentTime.ToString("u")));

      return true;
    }

    /// <summary>
    /// Initialize a client for a session and connects to the server
    /// </summary>
    /// <param name="applicationName">The application name, must be the same that is set in the server config file</param>
    /// <param name="serverUrl">The server uri</param>
    /// <param name="clientRequestHandle">The client request handle, must match the application name in the server config file</param>
    /// <param name="userName">Username, maybe null if not used</param>
    /// <param name="password">Password, maybe null if not used</param>
    /// <param name="browseOnly">If true only browsing will be done</param>
    /// <param name="eventHandling">For future use</param>
    /// <param name="historyDataHandling">For future use</param>
    /// <param name="securityMode">For future use</param>
    /// <param name="securityPolicy">For future use</param>
    /// <param name="authenticationMode">For future use</param>
    /// <param name="certificateFile">For future use</param>
    /// <param name="autoAcceptUntrustedCertificates">For future use</param>
    /// <param name="checkDomain">For future use</param>
    /// <returns>True on success</returns>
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
      Logger.Info($"Initializing OPC DA client url: '{serverUrl}' name: '{clientRequestHandle}'");
      ErrorMessage = string.Empty;
      ServerUrl = serverUrl;
      ClientRequestHandle = clientRequestHandle;
      LocaleID = "en";
      UserName = userName;
      Password = password;
      SamplingRate = 1000;
      SubscriptionPingRate = 30000;
      Variables = new Dictionary<string, IVariable>();

      if (server != null)
      {
        if (server.IsConnected)
        {
          server.Disconnect();
        }

        server.Dispose();
      }

      // The server URL must be a valid absolute URI. The constructor throws otherwise, and that is
      // not caught here.
      server = new OpcDaServer(new Uri(ServerUrl))
      {
        ClientName = clientRequestHandle
      };

      try
      {
        server.Connect();
      }
      catch (Exception ex)
      {
        Logger.Error("Connect, '" + ClientRequestHandle + "' unable to connect to the remote server '" + ex.Message + "'");
        ErrorMessage = "Connect, unable to connect to the remote server, '" + ex.Message + "'";
        return false;
      }

      // GetStatus always returns true and throws on failure, so this branch is not reached. A
      // status failure escapes Init as an exception.
      if (!GetStatus(false))
      {
        Logger.Error("GetStatus, '" + ClientRequestHandle + "' unable to connect to the remote server '" + serverUrl + "'");
        ErrorMessage = "GetStatus, unable to connect to the remote server, '" + serverUrl + "'";
        return false;
      }

      browser = new OpcDaBrowserAuto(server);
      // The lookup must be built before any Read, Write, browse or Subscribe, because all of them
      // resolve names through it.
      CreateBrowseLookup();

      // The subscription is created only once per client. Calling Init again keeps the existing
      // MainSubscription and creates a new group on the new server.
      if (!browseOnly)
      {
        subscriptionGroup = server.AddGroup("MainSubscription");
        subscriptionGroup.IsActive = true;
        subscriptionGroup.PercentDeadband = 0;
        subscriptionGroup.ClientHandle = 1;
        subscriptionGroup.KeepAlive = TimeSpan.FromSeconds(10);
        subscriptionGroup.UpdateRate = TimeSpan.FromMilliseconds(SamplingRate);
        // Change notifications arrive on a library thread. They are only queued here, and
        // SubscriptionPolledRefresh drains them.
        subscriptionGroup.ValuesChanged += (sender, e) =>
        {
          queue.Enqueue(e.Values);
        };

        if (MainSubscription == null)
        {
          MainSubscription = new Subscription(this, "Main");
          MainSubscription.ConnectionStateChanged += MainSubscriptionOnConnectionStateChanged;
        }
      }

      // Replaces any QuantityManager assigned before Init.
      QuantityManager = new Manager(string.Empty); 
      return true;
    }

    /// <summary>
    /// Read the specified item from the server
    /// </summary>
    /// <param name="name">The item name</param>
    /// <param name="value">The item value</param>
    /// <param name="suppressError">True means an errors is not logged</param>
    /// <returns>True on success</returns>
    public bool Read(string name, out ItemData value, bool suppressError = false)
    {
      if (Lookup.ContainsKey(name))
      {
        var itemId = Lookup[name];
        // Sends a one-second maximum age for the item.
        var result = server.Read(
          new[] {itemId},
          new[] {TimeSpan.FromSeconds(1)});

        // Name holds the server item id, not the browse path passed in.
        value = new ItemData {Name = itemId};
        // When the server returns nothing usable, the method still returns true, but Value,
        // Timestamp and Quality are left unset.
        if (result != null && result.Length == 1)
        {
          value.Value = result[0].Value;
          value.Timestamp = result[0].Timestamp.UtcDateTime;
          value.Quality = DaQualityStatusToQualityType(result[0].Quality.Status);
        }

        return true;
      }
      value = default(ItemData);
      return false;
    }

    /// <summary>
    /// Read archived/historical values for the given variable
    /// </summary>
    /// <param name="variable">The variable to read history</param>
    /// <param name="timeStampStart">The start time</param>
    /// <param name="timeStampEnd">The end time</param>
    /// <param name="thinOut">True to apply thin-out or aggregates</param>
    public void ReadHistory(IVariable variable, DateTime? timeStampStart, DateTime? timeStampEnd, bool thinOut)
    {
      Task.Factory.StartNew(() => { LoadHistory(variable, timeStampStart, timeStampEnd, thinOut); });
    }

    /// <summary>
    /// Force read the variables given in the parameter 'variables'. If null read all the variables in the subscription already.
    /// </summary>
    /// <param name="variables">The variables to update or null</param>
    public void ReadSubscriptionValues(IEnumerable<IVariable> variables)
    {
    }

    /// <summary>
    /// Remove a variable from the client. Succeeds even if the variable has not been added.
    /// </summary>
    /// <param name="variable">The variable to remove</param>
    public void RemoveVariable(IVariable variable)
    {
      MainSubscription.RemoveVariable(variable);
    }

    /// <summary>
    /// Start the main subscription and data monitoring
    /// </summary>
    public void Start()
    {
      MainSubscription.Start();
    }

    /// <summary>
    /// Stop the main subscription and data monitoring
    /// </summary>
    public void Stop()
    {
      MainSubscription?.Stop();
    }

    /// <summary>
    /// Setup and create an item for subscription
    /// </summary>
    /// <param name="names">The variables names</param>
    /// <param name="subscriptionPingRate">The subscription ping rate</param>
    /// <param name="samplingRate">The sampling rate</param>
    /// <param name="deadBand">The deadband, only used in an monitored item</param>
    /// <param name="enableBuffering">Server based buffering for on/off</param>
    /// <returns>A server subscription handle, this handle is used for further calls</returns>
    public string Subscribe(string[] names, int subscriptionPingRate, int samplingRate, float deadBand, bool enableBuffering)
    {
      var items = new List<OpcDaItemDefinition>();
      foreach (var name in names)
      {
        // Any unknown name throws before the group is changed, so no items are added.
        var id = Lookup[name];
        var item = new OpcDaItemDefinition
        {
          ItemId = id,
          IsActive = true
        };

        items.Add(item);
      }

      // Every subscribed item goes into the single main group, whatever rates and deadband are
      // passed in.
      var results = subscriptionGroup.AddItems(items);
      foreach (var result in results)
      {
        if (result.Error.Failed)
        {
           Logger.Error($"Subscribe, '{ClientRequestHandle}' error adding items: {result.Error}");
        }
      }

      // The returned handle is always the group name, so all subscriptions share one handle.
      return subscriptionGroup.Name;
    }

    /// <summary>
    /// Cancel the  existing subscription
    /// </summary>
    /// <param name="serverSubscriptionHandle">The subscription handle</param>
    public  void SubscriptionCancel(string serverSubscriptionHandle)
    {
      // The handle is ignored, and every item in the main group is removed.
      if (subscriptionGroup.Items.Count > 0)
      {
        subscriptionGroup.RemoveItems(subscriptionGroup.Items);
      }
    }

    /// <summary>
    /// Get the events for the subscription, one at a time
    /// </summary>
    /// <param name="serverSubHandles">The server subscription handle</param>
    /// <param name="holdTime">Not used</param>
    /// <param name="waitTime">Not used</param>
    /// <param name="result">An error indicator</param>
    /// <returns>The events</returns>
    public List<ItemData[]> SubscriptionPolledRefresh(string[] serverSubHandles, uint holdTime, uint waitTime,
      out Subscription.Result result)
    {
      result = Subscription.Result.Success;

      var list = new List<ItemData[]>();
      // Drains everything queued at the time of the call. Each changed item is returned as its own
      // single-element array.
      if (!queue.IsEmpty)
      {
        do
        {
          OpcDaItemValue[] values;
          if (queue.TryDequeue(out values))
          {
            foreach (var value in values)
            {
              var data = new ItemData
              {
                Value = value.Value,
                Name = Lookup.FirstOrDefault(v => v.Value == value.Item.ItemId).Key,
                Timestamp = value.Timestamp.UtcDateTime,
                Quality = DaQualityStatusToQualityType(value.Quality.Status)
              };

              list.Add(new [] { data });
            }
          }
        } while (!queue.IsEmpty);
      }
      else
      {
        // When nothing is queued, the caller is blocked for one sampling period, so a polling loop
        // does not spin.
        Thread.Sleep(SamplingRate);
      }

      return list;
    }

    /// <summary>
    /// Update the user identity
    /// </summary>
    /// <param name="authenticationMode"></param>
    /// <param name="userName"></param>
    /// <param name="password"></param>
    /// <param name="certificateFile"></param>
    public void UpdateUserIdentity(
      AuthenticationMode authenticationMode,
      string userName,
      string password,
      string certificateFile = null)
    {
    }

    /// <summary>
    /// Terminate and deallocate resources in the client
    /// </summary>
    public virtual void Term()
    {
      // Throws if Init was never called, because server is still null.
      server.Disconnect();
      server.Dispose();
    }

    /// <summary>
    /// Format the client to a string
    /// </summary>
    /// <returns></returns>
    public override string ToString()
    {
      return $"Url:'{ServerUrl}' Variables:{Variables.Count}";
    }

    /// <summary>
    /// Write a single value to the named item
    /// </summary>
    /// <param name="name">The item name or path</param>
    /// <param name="value">The value to write</param>
    /// <param name="suppressError">True means an errors is not logged</param>
    /// <returns>True on success</returns>
    public bool Write(string name, object value, bool suppressError = false)
    {
      return Write(new[] {name}, new[] {value}, suppressError);
    }

    /// <summary>
    /// Write a set of values to the named items
    /// </summary>
    /// <param name="names">The names of the items</param>
    /// <param name="values">The values to write</param>
    /// <param name="suppressError">True means an errors is not logged</param>
    /// <returns>True on success</returns>
    public bool Write(string[] names, object[] values, bool suppressError = false)
    {
      try
      {
        var result = true;
        // Any unknown name throws here and goes straight to the fallback, which fails the same
        // way.
        var itemIds = names.Select(name => Lookup[name]).ToList();
        Logger.Info("Write, names '" + string.Join(", ", names) +
              "' itemdIds '" + string.Join(", ", itemIds) +
              "' values '" + string.Join(", ", values) +
              "' types '" + string.Join(",", values.Select(v => v.GetType())) + "'");

        var vqts = new List<OpcDaVQT>();
        foreach (var value in values)
        {
          var vqt = new OpcDaVQT
          {
            Value = value,
            Timestamp = DateTime.UtcNow,
            Quality = new OpcDaQuality(OpcDaQualityStatus.Good)
          };

          vqts.Add(vqt);
        }

        // Results come back in the order of itemIds, so the running index matches each result to
        // its item id.
        var results = server.WriteVQT(itemIds, vqts);
        var index = 0;
        foreach (var hResult in results)
        {
          if (hResult.Failed)
          {
            result = false;
            Logger.Error($"Write to variable '{itemIds[index]}' failed");
          }

          index++;
        }

        return result;
      }
      catch (Exception ex)
      {
        Logger.Warn($"Write, '{ClientRequestHandle}' items '{string.Join(", ", names)}' exception, {ex.Message} {ex.InnerException?.Message}");

        try
        {
          // Create a group
          var group = server.AddGroup("g1");

          var itemIds = names.Select(name => Lookup[name]).ToList();
          // Prepare item definitions
          var items = new List<OpcDaItemDefinition>();
          foreach (var id in itemIds)
          {
            items.Add(new OpcDaItemDefinition
            {
              ItemId = id,
              IsActive = true
            });
          }

          // Add items
          group.AddItems(items.ToArray());

          // Activate the group
          group.IsActive = true;

          // Write Synchronously
          var results = group.Write(group.Items, values);
          
          // Remove group
          server.RemoveGroup(group);

          return results.All(r => !r.Failed);
        }
        catch (Exception exw)
        {
          Logger.Error($"Write using group, '{ClientRequestHandle}' items '{string.Join(", ", names)}' exception, {exw.Message} {exw.InnerException?.Message}");
        }

        // After both attempts fail, the result is false.
        return false;
      }
    }

    /// <summary>
    ///  Read the values of the items in a synchronous way
    /// </summary>
    /// <param name="names">The names of the items to read</param>
    /// <param name="values">The values returned</param>
    public void ReadValues(string[] names, out object[] values)
    {
      // Names are sent as raw item ids, without the lookup translation used by Read.
      var results = server.Read(names, Enumerable.Repeat(TimeSpan.MaxValue, names.Length).ToArray());
      values = results.Select(result => result.Value).ToArray();
    }

    #endregion

    #region Protected Methods

    /// <summary>
    /// Load the history
    /// </summary>
    /// <param name="variable">The variable to read history</param>
    /// <param name="timeStampStart">The start time</param>
    /// <param name="timeStampEnd">The end time</param>
    /// <param name="thinOut">True to apply thin-out or aggregates</param>
    protected virtual void LoadHistory(IVariable variable, DateTime? timeStampStart, DateTime? timeStampEnd,
      bool thinOut)
    {
      Logger.Info("LoadHistory base");
      variable.SetHistory(null);
    }

    /// <summary>
    /// Called when the state of the main subscription is changed
    /// </summary>
    /// <param name="connectionState">The state of the connection</param>
    protected void MainSubscriptionOnConnectionStateChanged(ConnectionState connectionState)
    {
      try
      {
        switch (connectionState)
        {
          case ConnectionState.Disconnected:
          {
            OnConnectionStateChanged(ConnectionState.Disconnected);
            Logger.Error("Client '" + ClientRequestHandle + "' handle '" + MainSubscription.ServerHandle +
                         "' disconnected");
            foreach (var variable in Variables.Values)
            {
              variable.Quality = QualityType.bad;
              variable.QualityGood = false;
              // Assigns the value back to itself only so the setter runs and reports the bad
              // quality change.
              variable.Value = variable.Value;
            }

            break;
          }
          case ConnectionState.Connected:
          {
            OnConnectionStateChanged(ConnectionState.Connected);
            Logger.Info("Client '" + ClientRequestHandle + "' reconnected");
            // Currently does nothing, because ReadSubscriptionValues has an empty body.
            ReadSubscriptionValues(null);
            break;
          }
        }
      }
      catch (Exception ex)
      {
        Logger.Error("Main subscription on connection state changed exception, '" + ClientRequestHandle + "' '" +
                     ex.Message + "'");
      }
    }

    #endregion

    #region Private Methods

    private static string DecompressString(string value)
    {
      var input = Convert.FromBase64String(value);
      if (input.Length < 4)
      {
        throw new InvalidDataException("Compressed data is too short to contain a length header");
      }

      // The first four bytes hold the uncompressed length as a little-endian Int32 on the usual
      // platforms, and the gzip stream starts right after them. A negative length is rejected
      // because it would make the read limit meaningless.
      var headerLength = BitConverter.ToInt32(input, 0);
      if (headerLength < 0)
      {
        throw new InvalidDataException("Compressed data has an invalid length header");
      }

      using (var stream = new MemoryStream(input, 4, input.Length - 4))
      using (var output = new MemoryStream())
      {
        using (var gzip = new GZipStream(stream, CompressionMode.Decompress))
        {
          var chunk = new byte[81920];
          int read;
          // Reads only up to the length stored in the 4-byte header, so trailing or oversized
          // decompressed data is cut off. For example, with a header of 100000, the first read
          // asks for 81920 bytes and the second for at most 18080.
          while (output.Length < headerLength &&
                 (read = gzip.Read(chunk, 0, (int)Math.Min(chunk.Length, headerLength - output.Length))) > 0)
          {
            output.Write(chunk, 0, read);
          }
        }

        // GetBuffer returns the whole internal buffer, which can be larger than the data, so the
        // length must be passed to decode only the bytes written.
        return Encoding.UTF8.GetString(output.GetBuffer(), 0, (int)output.Length);
      }
    }

    //  Create the browse tree to item id lookup table
    private void CreateBrowseLookup()
    {
      // Cleared so ReadTree detects the delimiter again on each lookup build, instead of keeping
      // the "/" default.
      Delimiter = string.Empty;
      // The empty key maps to the empty item id, so an empty relative path resolves to the root of
      // the server tree.
      Lookup = new Dictionary<string, string> {{string.Empty, string.Empty}};
      string path = string.Empty;
      ReadTree(string.Empty, ref path);
      if (string.IsNullOrEmpty(Delimiter))
      {
        Logger.Error($"CreateBrowseLookup, '{ClientRequestHandle}', no delimiter found");
      }

      var keyLookup = new Dictionary<string, string>();
      foreach (var entry in Lookup)
      {
        // Swaps the placeholder for the detected delimiter in every key. If no delimiter was found
        // it becomes empty, so the path segments run together and two different paths could
        // collide, which makes Add throw.
        keyLookup.Add(entry.Key.Replace(DelimiterPlaceHolder, Delimiter), entry.Value);
      }

      Lookup = keyLookup;
    }

    //  Main browse function
    private bool Browse(string parentItemId, browseFilter filter, ref List<string> list, bool deep = true,
      bool suppressError = false)
    {
      var tree = browser.GetElements(parentItemId);
      for (var index = 0; index < tree.Length; index++)
      {
        var element = tree[index];
        if (element != null)
        {
          switch (filter)
          {
            case browseFilter.all:
              // Maps the server item id back to the browse path, like the other filters.
              list.Add(Lookup.FirstOrDefault(t => t.Value.Equals(element.ItemId)).Key);
              break;
            case browseFilter.branch:
              // A branch is anything that is not an item, or an item that also has children.
              if (!element.IsItem || element.IsItem && element.HasChildren)
              {
                // Maps the server item id back to the browse path by a linear reverse search. An
                // id that is not in the lookup adds a null entry to the list.
                var key = Lookup.FirstOrDefault(t => t.Value.Equals(element.ItemId)).Key;
                list.Add(key);
              }

              break;
            case browseFilter.item:
              if (element.IsItem)
              {
                var key = Lookup.FirstOrDefault(t => t.Value.Equals(element.ItemId)).Key;
                list.Add(key);
              }

              break;
          }

          if (deep)
          {
            if (element.HasChildren)
            {
              // Recursion depth follows the depth of the server tree.
              Browse(element.ItemId, filter, ref list, true, suppressError);
            }
          }
        }
      }

      return true;
    }

    //  Recursively load the tree
    private void ReadTree(string parentItemId, ref string path)
    {
      var result = browser.GetElements(parentItemId);
      foreach (var element in result)
      {
        if (element != null)
        {
          if (path == string.Empty)
          {
            //  When path is empty then this is the root of the tree
            Lookup.Add(element.Name ?? "", element.ItemId);
          }
          else
          {
            // Only the first child whose item id differs from its name sets the delimiter. Every
            // key built later assumes that same character.
            if (string.IsNullOrEmpty(Delimiter))
            {
              if (element.ItemId != element.Name)
              {
                // The delimiter is taken as the single character just before the element name
                // inside its item id. For example, item id "Plant.Boiler1" with name "Boiler1"
                // gives "."; the name must appear after at least one character.
                var index = element.ItemId.LastIndexOf(element.Name, StringComparison.Ordinal);
                if (index > 0)
                {
                  Delimiter = element.ItemId.Substring(index - 1, 1);
                }
              }
            }

            // Child keys are joined with a placeholder because the real delimiter is not yet known
            // while the tree is walked. CreateBrowseLookup replaces it once the delimiter has been
            // found.
            Lookup.Add(path + DelimiterPlaceHolder + element.Name, element.ItemId);
          }

          if (element.HasChildren)
          {
            // The path used for children follows the same rule as the lookup keys, so a key at any
            // depth is the chain of names joined by the placeholder.
            var n = path == string.Empty ? element.Name ?? "" : path + DelimiterPlaceHolder + element.Name;
            ReadTree(element.ItemId, ref n);
          }
        }
      }
    }

    //  Browse using the client side cache
    private bool BrowseCache(string relativeUrl, browseFilter filter, ref List<string> list,
      bool deep = true, bool suppressError = false)
    {
      var result = true;
      try
      {
        if (staticInformationCache.ContainsKey(relativeUrl))
        {
          staticInformationCache.TryGetValue(relativeUrl, out var variable);
          // Children are found by ParentId matching the parent's VariableId. Each lookup scans the
          // whole cache, so a deep browse costs one full scan per branch.
          foreach (var item in staticInformationCache.Values.Where(v => v.ParentId == variable.VariableId))
          {
            // A cache entry with no Type is treated as a branch, and any entry with a type as an
            // item.
            if (item.Type == null)
            {
              if (filter == browseFilter.all || filter == browseFilter.branch)
              {
                list.Add(item.Path);
              }

              if (deep)
              {
                // The nested call omits deep, so the optional default true applies, and it also
                // omits suppressError.
                BrowseCache(item.Path, filter, ref list);
              }
            }
            else if (filter == browseFilter.all || filter == browseFilter.item)
            {
              list.Add(item.Path);
            }
          }
        }
        else
        {
          Logger.Info($"BrowseCache, '{ClientRequestHandle}' item '{relativeUrl}' not found in cache");
        }
      }
      catch (Exception ex)
      {
        Logger.Error($"BrowseCache, '{ClientRequestHandle}' internal cache exception:{ex.Message}");
        result = false;
      }

      return result;
    }

    #endregion

    public List<Tuple<string, string>> Information { get; } = new List<Tuple<string, string>>();

    public string Delimiter { get; private set; } = "/";
    protected static readonly Logger Logger = LogManager.GetCurrentClassLogger(); 
  }
}
