/*
 * Wraps an OPC XML-DA server behind the generated SOAP proxy held in `service`, turning Read,
 * Write, Browse, GetProperties, GetStatus, Subscribe, SubscriptionPolledRefresh and
 * SubscriptionCancel calls into the IClientBase operations. Init must run first: it sets the proxy
 * URL and credentials, creates the Variables dictionary, probes the server with GetStatus and,
 * unless only browsing, creates the "Main" subscription, whose state callback marks variables bad
 * or re-reads them. Browsing and static properties come from a JSON cache once
 * LoadStaticInformationCache has filled it, and from the server otherwise. Each server call sends
 * ClientRequestHandle and compares it with the handle echoed in the reply.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using EvreRen.Common;
using EvreRen.OPC.Client.Interfaces;
using EvreRen.OPC.Client.XMLDA.Proxy;
using EvreRen.PhysicalQuantity;
using Newtonsoft.Json;
using NLog;

namespace EvreRen.OPC.Client.XMLDA
{
  /// <summary>
  /// Base client that derived classes extend by overriding Init, Term, RaiseEvent and LoadHistory;
  /// the public surface implements IClientBase.
  /// </summary>
  [Obsolete("Use new XML DA client")]
  public class ClientXMLDABase : IClientBase
  {
    #region EVENTS

    /// <summary>
    /// Raised through OnConnectionStateChanged, which MainSubscriptionOnConnectionStateChanged
    /// calls when the main subscription becomes connected or disconnected.
    /// </summary>
    public event ConnectionStateChangedEventHandler ConnectionStateChanged;

    #endregion



    #region INTERFACE - OPC SERVER DATA
    
    /// <summary>
    /// Sent with every request and compared ordinally with the handle in the reply; a mismatch is
    /// logged everywhere, and it also fails Write, Subscribe, GetProperties and (unless suppressed)
    /// Browse.
    /// </summary>
    public string ClientRequestHandle { get; set; }

    /// <summary>
    /// Rebuilt by each GetStatus that gets as far as its information step, with eight label/value
    /// pairs; empty before the first such call.
    /// </summary>
    public List<Tuple<string, string>> Information => information;

    /// <summary>
    /// Init sets this to "en"; every request's options or locale argument takes it from here.
    /// </summary>
    public string LocaleID { get; set; }

    /// <summary>
    /// Created by the first Init that succeeds with browseOnly false and reused by later Init
    /// calls; while it is null, AddVariable, RemoveVariable and Start cannot work, but Stop
    /// tolerates it.
    /// </summary>
    public ISubscription MainSubscription { get; private set; }

    public string Password { get; private set; }

    /// <summary>
    /// Init sets this to 1000; it reaches the subscription only when Start copies it, so a change
    /// after Start needs another Start.
    /// </summary>
    public int SamplingRate { get; set; }

    /// <summary>
    /// Init sets this to 30000; like SamplingRate, it is copied into MainSubscription only by
    /// Start.
    /// </summary>
    public int SubscriptionPingRate { get; set; }

    /// <summary>
    /// The getter drops a single trailing slash, so a proxy URL ending in "/da/" reads back ending
    /// in "/da"; the setter writes the value to the proxy unchanged.
    /// </summary>
    public string ServerUrl
    {
      get
      {
        var value = service.Url;
        // Only one slash is removed; a URL ending in "//" still ends in "/" afterwards.
        if (value.EndsWith("/"))
        {
          value = value.Substring(0, value.Length - 1);
        }
        return value;
      }
      set => service.Url = value;
    }

    public string UserName { get; protected set; }

    #endregion



    #region INTERFACE - VIRTUAL DATA

    public Manager QuantityManager { get; set; }

    #endregion



    #region INTERFACE - CLIENT DATA

    /// <summary>
    /// Set by GetStatus (true only on success), by Init and by the main subscription's state
    /// callback.
    /// </summary>
    public bool IsOnline { get; set; }

    public string ErrorMessage { get; private set; }

    public int NumberOfVariables => Variables.Count;

    /// <summary>
    /// Keyed by item name (RelativeUrl); ReadSubscriptionValues and Subscribe match server replies
    /// to entries by that name. It is null until Init, so NumberOfVariables and ToString need Init
    /// first.
    /// </summary>
    protected Dictionary<string, IVariable> Variables { get; set; }

    #endregion


    #region PUBLIC METHODS

    public void OnConnectionStateChanged(ConnectionState connectionState)
    {
      ConnectionStateChanged?.Invoke(connectionState);
    }

    #endregion



    #region INTERFACE - SUBSCRIPTION

    /// <summary>
    /// Only registers the variable with the main subscription; the Variables dictionary is filled
    /// by CreateVariable, not here.
    /// </summary>
    public void AddVariable(IVariable variable)
    {
      MainSubscription.AddVariable(variable);
    }
    #endregion



    #region INTERFACE - BROWSING

    /// <summary>
    /// As soon as the static cache holds any entry, all three browse methods read the cache only
    /// and the server is not queried.
    /// </summary>
    public bool BrowseAll(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false)
    {
      if (staticInformationCache.Count > 0)
      {
        return BrowseCache(relativeUrl, browseFilter.all, ref list, deep, suppressError);
      }

      return Browse(relativeUrl, browseFilter.all, ref list, deep, suppressError);
    }

    public bool BrowseDomains(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false)
    {
      if (staticInformationCache.Count > 0)
      {
        return BrowseCache(relativeUrl, browseFilter.branch, ref list, deep);
      }

      return Browse(relativeUrl, browseFilter.branch, ref list, deep, suppressError);
    }

    public bool BrowseItems(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false)
    {
      if (staticInformationCache.Count > 0)
      {
        return BrowseCache(relativeUrl, browseFilter.item, ref list, deep);
      }

      return Browse(relativeUrl, browseFilter.item, ref list, deep, suppressError);
    }
    #endregion



    #region INTERFACE - VARIABLES

    /// <summary>
    /// A new name gets a Variable loaded with both static and dynamic properties; if that fails,
    /// null is returned and nothing is stored. A known name returns the stored instance after
    /// refreshing only its dynamic properties, or null if the refresh fails, in which case the
    /// entry stays in the dictionary.
    /// </summary>
    public IVariable CreateVariable(string name, bool suppressError = false)
    {
      IVariable variable;
      if (!Variables.ContainsKey(name))
      {
        variable = new Variable(this, name);
        if (!variable.GetProperties(PropertyValues.Both, suppressError))
        {
          return null;
        }
        // If the property load left no value, the item is read directly and value, timestamp and
        // quality are copied; a failed Read leaves itemData at its default, so Value stays null.
        if (variable.Value == null)
        {
          ItemData itemData;
          Read(name, out itemData);
          variable.Value = itemData.Value;
          variable.Timestamp = itemData.Timestamp;
          variable.Quality = itemData.Quality;
          variable.QualityGood = itemData.Quality == QualityType.good;
        }
        Variables.Add(name, variable);
        return variable;
      }
      Variables.TryGetValue(name, out variable);
      return variable != null && variable.GetProperties(PropertyValues.Dynamic, suppressError) ? variable : null;
    }

    /// <summary>
    /// Removes the entry by RelativeUrl only; the main subscription still holds the variable until
    /// RemoveVariable is called. A null variable throws inside the try and is logged, not thrown.
    /// </summary>
    public void DeleteVariable(IVariable variable)
    {
      try
      {
        if (Variables.ContainsKey(variable.RelativeUrl))
        {
          Variables.Remove(variable.RelativeUrl);
        }
      }
      catch (Exception exception)
      {
        Logger.Error("Delete variable, exception '" + exception.Message);
      }
    }

    #endregion



    #region INTERFACE - METHOD

    /// <summary>
    /// A method call is encoded as one Write of ordered items: "&lt;path&gt;/Begin" = true, one
    /// "&lt;path&gt;/&lt;Name&gt;" per argument, then "&lt;path&gt;/End" = true. For arguments A
    /// and B this sends five items: Begin, A, B, End. The bool result of Write is ignored, but its
    /// exceptions reach the caller.
    /// </summary>
    public void ExecuteMethod(string methodPath, FunctionParameter[] methodArguments)
    {
      var tempName = new List<string> {methodPath + "/Begin"};
      var tempValue = new List<object> {true};
      foreach (var value in methodArguments)
      {
        tempName.Add(methodPath + "/" + value.Name);
        tempValue.Add(value.Value);
      }
      tempName.Add(methodPath + "/End");
      tempValue.Add(true);
      Write(tempName.ToArray(), tempValue.ToArray());
    }
    #endregion




    #region INTERFACE - CACHE SUPPORT

    public bool LoadDynamicValuesCache(List<string> names)
    {
      return true;
    }

    /// <summary>
    /// Reads one item whose value is a base64, length-prefixed gzip string holding a JSON list of
    /// CacheVariable, and adds each entry under its Path. TryAdd keeps the first entry for a
    /// duplicate path, so without clear the existing entries win. Returns the live dictionary
    /// itself, or null after any failure, in which case entries added before the failure remain.
    /// </summary>
    public ConcurrentDictionary<string, CacheVariable> LoadStaticInformationCache(string cacheVariablePath,
      bool clear = false, bool suppressError = false)
    {
      try
      {
        if (clear)
        {
          staticInformationCache.Clear();
        }
        Read(cacheVariablePath, out var itemData, suppressError);
        var variables =
          JsonConvert.DeserializeObject<List<CacheVariable>>(DecompressString(itemData.Value.ToString()));
        foreach (var variable in variables)
        {
          staticInformationCache.TryAdd(variable.Path, variable);
        }
        return staticInformationCache;
      }
      catch (Exception exception)
      {
        Logger.Error("GetCache, exception '" + exception.Message + "'");
      }
      return null;
    }
    #endregion



    #region INTERFACE - PROPERTIES

    /// <summary>
    /// The dynamic step reads the item and returns false when no value comes back, and the static
    /// step is then skipped. The static step answers from the cache on a hit; on a miss, or with an
    /// empty cache, it asks the server. In that case the server's list replaces the one built so
    /// far, so for Both the dynamic entries survive only if the server returns them as well.
    /// </summary>
    public bool GetProperties(string name, out List<PropertyData> properties,
      PropertyValues kind = PropertyValues.Both, bool suppressError = false)
    {
      properties = new List<PropertyData>();
      if (kind == PropertyValues.Dynamic || kind == PropertyValues.Both)
      {
        Read(name, out var itemData);
        if (itemData.Value != null)
        {
          properties.Add(new PropertyData {ID = PropertyID.Value, Value = itemData.Value});
          properties.Add(new PropertyData {ID = PropertyID.Quality, Value = itemData.Quality});
          properties.Add(new PropertyData {ID = PropertyID.Timestamp, Value = itemData.Timestamp});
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
            staticInformationCache.TryGetValue(name, out var variable);
            // Stays "Unknown" for any access-rights value that is not one of the three cases
            // below.
            var accessRights = "Unknown";
            switch (variable.AccessRights)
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
            properties.Add(new PropertyData {ID = PropertyID.AccessRights, Value = accessRights});
            properties.Add(new PropertyData {ID = PropertyID.Description, Value = variable.Description});
            // Optional cache fields are added only when present, so the number of properties
            // returned for a cached item varies from two upward.
            if (variable.MinEU != null)
            {
              properties.Add(new PropertyData {ID = PropertyID.LowEU, Value = variable.MinEU});
            }
            if (variable.MaxEU != null)
            {
              properties.Add(new PropertyData {ID = PropertyID.HighEU, Value = variable.MaxEU});
            }
            if (variable.FractionalDigits != null)
            {
              properties.Add(new PropertyData {ID = PropertyID.FractionalDigits, Value = variable.FractionalDigits});
            }
            if (variable.Info != null)
            {
              properties.Add(new PropertyData {ID = PropertyID.Information, Value = variable.Info});
            }
            if (variable.EU != null)
            {
              properties.Add(new PropertyData {ID = PropertyID.EngineeringUnits, Value = variable.EU});
            }
            if (variable.Quantity != null)
            {
              properties.Add(new PropertyData {ID = PropertyID.Quantity, Value = variable.Quantity});
            }
            if (variable.EUInfo != null)
            {
              properties.Add(new PropertyData {ID = PropertyID.EuInfo, Value = variable.EUInfo});
            }

            return true;
          }
          // A miss in a non-empty cache is only logged, and the lookup falls through to the server
          // request below.
          Logger.Info("Item '" + name + "' not found in cache");
        }

        // Exceptions from the server request are rethrown by the private overload and are not
        // caught here.
        GetProperties(new[] { name }, out var itemProperties);
        // itemProperties is null when the echoed handle was wrong; with one requested name only
        // index 0 applies. The method returns true even when nothing was found.
        if (itemProperties?[0] != null)
        {
          properties = itemProperties[0].Select(item =>
          {
            var identifier = PropertyID.Unknown;
            if (item.Name != null)
            {
              // Property names are matched to PropertyID case-insensitively, so a server name such
              // as "value" maps to PropertyID.Value.
              Enum.TryParse(item.Name.Name, true, out identifier);
            }
            var property = new PropertyData { ID = identifier, Value = item.Value };
            if (item.ResultID != null)
            {
              property.Result = item.ResultID.Name;
            }
            return property;
          }).ToList();
        }
      }
      return true;
    }
    #endregion



    #region INTERFACE - STABILITY

    /// <summary>
    /// Retrieves the server status and stores the server information.
    /// </summary>
    /// <param name="logInfo">Logs the server information when true</param>
    /// <returns>True upon success</returns>
    public bool GetStatus(bool logInfo)
    {
      // The outcome becomes IsOnline at the end, so any exception, even one while formatting the
      // reply, marks the client offline.
      bool success;
      try
      {
        var timeStart = DateTime.UtcNow;
        var result = service.GetStatus(LocaleID, ClientRequestHandle, out var status);
        // Server reply time minus the local UTC time taken just before the call, so transport
        // delay is included; a reply stamped 250 ms after the start logs 00:00:00.2500000.
        var difference = result.ReplyTime - timeStart;

        Logger.Info($"Time difference between client and server: '{difference}'");

        // Joins with ", " by testing whether the string is still empty before each append; locales
        // "en" and "de" give "en, de". Interface versions are joined the same way with "-".
        var localeIDsString = string.Empty;
        if (status.SupportedLocaleIDs != null)
        {
          foreach (var localeID in status.SupportedLocaleIDs)
          {
            if (string.CompareOrdinal(localeIDsString, string.Empty) != 0)
            {
              localeIDsString += ", ";
            }
            localeIDsString += localeID;
          }
        }

        var versionsString = string.Empty;
        if (status.SupportedInterfaceVersions != null)
        {
          foreach (var version in status.SupportedInterfaceVersions)
          {
            if (string.CompareOrdinal(versionsString, string.Empty) != 0)
            {
              versionsString += "-";
            }
            versionsString += version.ToString();
          }
        }

        if (logInfo)
        {
          Logger.Info("Vendor: " + status.VendorInfo);
          Logger.Info("Product version: " + status.ProductVersion);
          Logger.Info("Status: " + status.StatusInfo);
          Logger.Info("Interface versions: " + versionsString);
          Logger.Info("Locale IDs: " + localeIDsString);
          Logger.Info("Revised locale ID: " + result.RevisedLocaleID);
          Logger.Info($"Server started at: {status.StartTime:HH:mm:ss,fff}");
          Logger.Info($"Server state: {result.ServerState}");
        }

        information.Clear();
        information.Add(new Tuple<string, string>("Vendor", status.VendorInfo));
        information.Add(new Tuple<string, string>("Product version", status.ProductVersion));
        information.Add(new Tuple<string, string>("Status", status.StatusInfo));
        information.Add(new Tuple<string, string>("Interface versions", versionsString));
        information.Add(new Tuple<string, string>("Local IDs", localeIDsString));
        information.Add(new Tuple<string, string>("Revised locale ID", result.RevisedLocaleID));
        // The "u" format pattern prints the timestamp in the universal sortable pattern without
        // converting its time zone.
        information.Add(new Tuple<string, string>("Server started", status.StartTime.ToString("u")));
        information.Add(new Tuple<string, string>("Server state", result.ServerState.ToString()));

        // Appending string.Empty turns a null echoed handle into an empty string before the
        // ordinal comparison; here a mismatch is only logged and success is kept.
        if (string.CompareOrdinal(result.ClientRequestHandle + string.Empty, ClientRequestHandle) != 0)
        {
          Logger.Error("GetStatus, the returned client handle is wrong, client:'" + ClientRequestHandle + "'");
        }
        success = true;
      }
      catch (Exception exception)
      {
        Logger.Error("GetStatus exception client:'" + ClientRequestHandle + "' message:'" + exception.Message + "'");
        success = false;
      }
      IsOnline = success;
      return success;
    }

    /// <summary>
    /// The URL and credentials must be set before the GetStatus probe, which is the first server
    /// call. Variables is created before the probe, so even a failed Init leaves an empty
    /// dictionary. QuantityManager is replaced on every successful call, and the main subscription
    /// is created only once.
    /// </summary>
    public virtual bool Init(string applicationName, string serverUrl, string clientRequestHandle, string userName,
      string password, bool browseOnly = false, IEventHandling eventHandling = null,
      IHistoryDataHandling historyDataHandling = null, SecurityMode securityMode = SecurityMode.None,
      SecurityPolicy securityPolicy = SecurityPolicy.None,
      AuthenticationMode authenticationMode = AuthenticationMode.Anonymous, string certificateFile = null,
      bool autoAcceptUntrustedCertificates = false, bool checkDomain = true)
    {
      Logger.Info("Initializing OPC XML DA client url: '" + serverUrl + "' name: '" + clientRequestHandle + "'");
      ErrorMessage = string.Empty;
      ServerUrl = serverUrl;
      ClientRequestHandle = clientRequestHandle;
      LocaleID = "en";
      UserName = userName;
      Password = password;
      SamplingRate = 1000;
      SubscriptionPingRate = 30000;
      service.PreAuthenticate = true;
      service.Credentials = new NetworkCredential(userName, password);

      Variables = new Dictionary<string, IVariable>();

      // GetStatus already sets IsOnline; a false result stores ErrorMessage for the caller and
      // skips creating the subscription.
      if (!GetStatus(false))
      {
        Logger.Error("Unable to connect to the remote server '" + serverUrl + "'");
        ErrorMessage = "Connect, unable to connect to the remote server, '" + serverUrl + "'";
        return false;
      }
      IsOnline = true;
      if (!browseOnly && MainSubscription == null)
      {
        MainSubscription = new Subscription(this, "Main");
        // From here on, subscription connect and disconnect transitions reach
        // MainSubscriptionOnConnectionStateChanged.
        MainSubscription.ConnectionStateChanged += MainSubscriptionOnConnectionStateChanged;
      }
      QuantityManager = new Manager(string.Empty);
      return true;
    }
    #endregion




    #region INTERFACE - EVENTS AND HISTORY

    /// <summary>
    /// An empty virtual method here; MainSubscriptionOnConnectionStateChanged calls it on every
    /// disconnect and reconnect, so an override receives those events.
    /// </summary>
    public virtual void RaiseEvent(string message, object[] arguments, Level level, Guids identifiers,
      string logicalPath = "", string physicalPath = "", Domain domain = Domain.None, EventType eventType = EventType.Info, DateTime timestamp = default(DateTime))
    {
    }

    #endregion

    /// <summary>
    /// The quality field is cast straight to QualityType, so the two enums must share numeric
    /// values; an item without quality counts as good. Exceptions from the private Read reach the
    /// caller.
    /// </summary>
    public void Read(string[] names, out List<ItemData> values, bool suppressError = false)
    {
      Read(names, out List<ItemValue> itemValues, suppressError);
      values = itemValues.Select(value =>
      {
        var quality = QualityType.good;
        if (value.Quality != null)
        {
          quality = (QualityType) value.Quality.QualityField;
        }
        return new ItemData
        {
          Name = value.ItemName,
          Value = value.Value,
          Timestamp = value.Timestamp,
          Quality = quality
        };
      }).ToList();
    }

    /// <summary>
    /// Any exception becomes false instead of propagating. If the server returns no items, the
    /// result is still true and value keeps its default with a null Value.
    /// </summary>
    public bool Read(string name, out ItemData value, bool suppressError = false)
    {
      value = new ItemData();
      try
      {
        List<ItemValue> itemValues;
        Read(new[] {name}, out itemValues, suppressError);
        if (itemValues != null && itemValues.Count > 0)
        {
          var temp = QualityType.good;
          if (itemValues[0].Quality != null)
          {
            temp = (QualityType) itemValues[0].Quality.QualityField;
          }
          value = new ItemData
          {
            Value = itemValues[0].Value,
            Timestamp = itemValues[0].Timestamp,
            Quality = temp
          };
        }
        return true;
      }
      catch
      {
        return false;
      }
    }

    /// <summary>
    /// Returns at once; LoadHistory runs on a task-pool thread and hands its result to the variable
    /// through SetHistory.
    /// </summary>
    public void ReadHistory(IVariable variable, DateTime? timeStampStart, DateTime? timeStampEnd, bool thinOut)
    {
      Task.Factory.StartNew(() => { LoadHistory(variable, timeStampStart, timeStampEnd, thinOut); });
    }
    
    /// <summary>
    /// A null argument means every registered variable. Replies are matched by returned item name,
    /// which ReturnItemName in the private Read provides. A name missing from Variables throws
    /// KeyNotFoundException, which is caught and logged, and the remaining items are then left
    /// untouched.
    /// </summary>
    public void ReadSubscriptionValues(IEnumerable<IVariable> variables)
    {
      try
      {
        var array = variables?.Select(variable => variable.RelativeUrl).ToArray() ??
                    Variables.Values.Select(variable => variable.RelativeUrl).ToArray();
        Read(array, out List<ItemData> itemData);
        foreach (var data in itemData)
        {
          var variable = Variables[data.Name];
          // The timestamp is updated even when the value is null; quality and value change only
          // for non-null values.
          variable.Timestamp = data.Timestamp.ToUniversalTime();
          if (data.Value != null)
          {
            Variables[data.Name].Quality = data.Quality;
            Variables[data.Name].QualityGood = data.Quality == QualityType.good;
            Variables[data.Name].Value = data.Value;
          }
          else
          {
            Logger.Error("ReadSubscriptionValues item '" + data.Name + "' null");
          }
        }
      }
      catch (Exception exception)
      {
        Logger.Error("ReadSubscriptionValues, exception '" + exception.Message + "'");
      }
    }

    public void RemoveVariable(IVariable variable)
    {
      MainSubscription.RemoveVariable(variable);
    }

    /// <summary>
    /// The rates must be copied before Start so the subscription uses the current client settings.
    /// </summary>
    public void Start()
    {
      MainSubscription.SamplingRate = SamplingRate;
      MainSubscription.SubscriptionPingRate = SubscriptionPingRate;
      MainSubscription.Start();
    }

    public void Stop()
    {
      MainSubscription?.Stop();
    }

    /// <summary>
    /// Per-item overrides are switched off, so the list-level sampling rate, deadband and buffering
    /// apply to every item. Any item error returns "Unknown" before any variable is updated. On
    /// success the server's subscription handle is returned; exceptions are logged and rethrown.
    /// </summary>
    public string Subscribe(string[] names, int subscriptionPingRate, int samplingRate, float deadband,
      bool enableBuffering)
    {
      string specifiedServerSubHandle;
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

      var index = 0;
      foreach (var t in names)
      {
        itemList.Items[index++] = new SubscribeRequestItem
        {
          ClientItemHandle = null,
          ItemPath = string.Empty,
          ItemName = t,
          RequestedSamplingRateSpecified = false,
          RequestedSamplingRate = 0,
          DeadbandSpecified = false,
          Deadband = 0.0F,
          EnableBufferingSpecified = false,
          EnableBuffering = false
        };
      }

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
        // The true flag asks the server to return current values in the reply, which the loop
        // below copies into the variables.
        var reply = service.Subscribe(options, itemList, true, subscriptionPingRate, out var items, out var errors,
          out specifiedServerSubHandle);
        foreach (var error in errors)
        {
          if (error != null)
          {
            Logger.Error("Subscribe error, '" + ClientRequestHandle + "' '" + error.ID.Name + "' names:'" +
                         string.Join(", ", names) + "'");
            return "Unknown";
          }
        }

        // A wrong echoed handle is treated like an item error, returning "Unknown" with no
        // variables updated.
        if (string.CompareOrdinal(reply.ClientRequestHandle + string.Empty, ClientRequestHandle) != 0)
        {
          Logger.Error("Subscribe error, the returned client handle is wrong, client:'" + ClientRequestHandle + "'");
          return "Unknown";
        }

        // Reply items are taken by index, one per requested name, and each is applied to every
        // registered variable whose RelativeUrl equals the returned item name.
        for (var i = 0; i < names.Length; i++)
        {
          var itemValue = items.Items[i].ItemValue;
          var variables = Variables.Values.Where<IVariable>(v => v.RelativeUrl == itemValue.ItemName);
          foreach (var variable in variables)
          {
            if (itemValue.Quality != null)
            {
              variable.Quality = (QualityType) itemValue.Quality.QualityField;
              variable.QualityGood = itemValue.Quality.QualityField == qualityBits.good;
            }
            else
            {
              variable.Quality = QualityType.good;
              variable.QualityGood = true;
            }
            // ReturnItemTime is false in the options, so a missing timestamp arrives as
            // DateTime.MinValue and the variable keeps its previous timestamp.
            if (itemValue.Timestamp != DateTime.MinValue)
            {
              variable.Timestamp = itemValue.Timestamp.ToUniversalTime();
            }
            variable.Value = itemValue.Value;
          }
        }
      }
      catch (Exception exception)
      {
        Logger.Error("Subscribe exception client:'" + ClientRequestHandle + "' message:'" + exception.Message + "'");
        throw;
      }
      return specifiedServerSubHandle;
    }

    /// <summary>
    /// An empty or null handle does nothing. The handle is passed by ref so the server can echo it
    /// back, and every failure is logged, never thrown.
    /// </summary>
    public void SubscriptionCancel(string serverSubscriptionHandle)
    {
      try
      {
        if (string.IsNullOrEmpty(serverSubscriptionHandle)) return;
        var client = ClientRequestHandle;
        service.SubscriptionCancel(serverSubscriptionHandle, ref client);
        if (string.CompareOrdinal(client + string.Empty, ClientRequestHandle) != 0)
        {
          Logger.Error("Subscription cancel error '" + ClientRequestHandle + "', the returned client handle is wrong");
        }
      }
      catch (Exception exception)
      {
        Logger.Error("Subscription cancel exception client:'" + ClientRequestHandle + "' message:'" + exception.Message + "'");
      }
    }

    /// <summary>
    /// Each reply list becomes one ItemData array; lists with null Items are skipped, so the
    /// response can hold fewer arrays than there are handles. A missing quality counts as good, and
    /// result comes from SubscriptionPolledRefreshInt.
    /// </summary>
    public List<ItemData[]> SubscriptionPolledRefresh(string[] serverSubHandles, uint holdTime, uint waitTime,
      out Subscription.Result result)
    {
      var response = new List<ItemData[]>();
      var reply = SubscriptionPolledRefreshInt(serverSubHandles, holdTime, waitTime, out result);
      foreach (var subscribePolledRefreshReplyItemList in reply)
      {
        if (subscribePolledRefreshReplyItemList.Items != null)
        {
          var itemsValues = subscribePolledRefreshReplyItemList.Items;
          var items = new ItemData[itemsValues.Length];
          for (var i = 0; i < itemsValues.Length; i++)
          {
            items[i].Name = itemsValues[i].ItemName;
            var opcQuality = itemsValues[i].Quality;
            if (opcQuality != null)
            {
              items[i].Quality = (QualityType) opcQuality.QualityField;
            }
            else
            {
              items[i].Quality = QualityType.good;
            }
            items[i].Timestamp = itemsValues[i].Timestamp;
            items[i].Value = itemsValues[i].Value;
          }
          response.Add(items);
        }
      }
      return response;
    }

    public void UpdateUserIdentity(AuthenticationMode authenticationMode, string userName, string password,
      string certificateFile = null)
    {
    }

    public virtual void Term()
    {
    }

    public override string ToString()
    {
      return $"Url:'{ServerUrl}' Variables:{Variables.Count}";
    }

    /// <summary>
    /// Wraps the single item in one-element arrays, so the rules of the array overload apply.
    /// </summary>
    public bool Write(string name, object value, bool suppressError = false)
    {
      return Write(new[] {name}, new[] {value}, suppressError);
    }

    /// <summary>
    /// Writes all names in a single request; values must have at least names.Length entries. Item
    /// errors and a wrong client handle make the result false. Exceptions are logged and rethrown
    /// regardless.
    /// </summary>
    public bool Write(string[] names, object[] values, bool suppressError = false)
    {
      var ok = true;
      var itemList = new WriteRequestItemList
      {
        Items = new ItemValue[names.Length]
      };

      // The items are built outside the try, so a values array shorter than names throws here
      // without being logged.
      for (var i = 0; i < names.Length; i++)
      {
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
        // The true flag asks for the written items back in the reply, one per name in the same
        // order.
        var result = service.Write(options, itemList, true, out var items, out var errors);
        foreach (var error in errors)
        {
          if (error != null)
          {
            ok = false;
            Logger.Error("Write error, '" + ClientRequestHandle + "' '" + error.ID.Name + "' '" + string.Join(", ", names) + "'");
          }
        }

        // A wrong echoed handle also makes the result false, even when no item reported an error.
        if (string.CompareOrdinal(result.ClientRequestHandle + string.Empty, ClientRequestHandle) != 0)
        {
          ok = false;
          Logger.Error("Write, the returned client handle is wrong, client:'" + ClientRequestHandle + "' '" + string.Join(", ", names) + "'");
        }

        for (var i = 0; i < names.Length; i++)
        {
          var itemValue = items.Items[i];
          if (itemValue.ResultID == null)
          {
            if (itemValue.Quality != null)
            {
              itemValue.Quality.QualityField.ToString();
              itemValue.Quality.LimitField.ToString();
              itemValue.Quality.VendorField.ToString(CultureInfo.InvariantCulture);
            }
            if (!itemValue.Value.GetType().IsArray)
            {
              itemValue.Value.ToString();
            }
            else
            {
              var array = (Array) itemValue.Value;
              var temp = string.Empty;
              foreach (var value in array)
              {
                temp += $"{value}\r\n";
              }
              temp.Substring(0, temp.Length - 2);
            }
            itemValue.Timestamp.ToString(CultureInfo.InvariantCulture);
            if (itemValue.ValueTypeQualifier != null)
            {
              _ = itemValue.ValueTypeQualifier.Name;
            }
          }
          else
          {
            _ = itemValue.ResultID.Name;
          }
        }
      }
      catch (Exception exception)
      {
        Logger.Error("Write exception client:'" + ClientRequestHandle + "' '" + string.Join(", ", names) + "', message:'" + exception.Message + "'");
        throw;
      }
      return ok;
    }

    /// <summary>
    /// Values come back in reply order, which the private Read takes index by index from the
    /// request; exceptions propagate.
    /// </summary>
    public void ReadValues(string[] names, out object[] values)
    {
      Read(names, out List<ItemData> itemData);
      values = itemData.Select(i => i.Value).ToArray();
    }

    /// <summary>
    /// The base version only logs and clears the variable's history with null; overrides load real
    /// data and run on the task started by ReadHistory.
    /// </summary>
    protected virtual void LoadHistory(IVariable variable, DateTime? timeStampStart, DateTime? timeStampEnd,
      bool thinOut)
    {
      Logger.Info("LoadHistory base");
      variable.SetHistory(null);
    }

    /// <summary>
    /// IsOnline is updated before the switch, so it is correct even if the handling below throws.
    /// Transitions other than Connected and Disconnected change only IsOnline, and exceptions are
    /// logged, not rethrown.
    /// </summary>
    protected void MainSubscriptionOnConnectionStateChanged(ConnectionState connectionState)
    {
      IsOnline = connectionState == ConnectionState.Connected;
      try
      {
        switch (connectionState)
        {
          case ConnectionState.Disconnected:
            OnConnectionStateChanged(ConnectionState.Disconnected);
            Logger.Info("Client '" + ClientRequestHandle + "' handle '" + MainSubscription.ServerHandle +
                        "' disconnected");
            RaiseEvent("Client '{0}' handle '{1}' disconnected",
              new object[] { ClientRequestHandle, MainSubscription.ServerHandle }, Level.Error, new Guids(),
              ServerUrl + "/" + ClientRequestHandle, null, Domain.None, EventType.Error);
            // Each variable is marked bad, and its Value is assigned to itself so that any logic
            // in the Value setter runs again with the new quality.
            foreach (var variable in Variables.Values)
            {
              variable.Quality = QualityType.bad;
              variable.QualityGood = false;
              variable.Value = variable.Value;
            }
            break;
          case ConnectionState.Connected:
            OnConnectionStateChanged(ConnectionState.Connected);
            Logger.Info("Client '" + ClientRequestHandle + "' reconnected");
            RaiseEvent("Client '{0}' reconnected", new object[] { ClientRequestHandle }, Level.Info, new Guids(),
              ServerUrl + "/" + ClientRequestHandle, null, Domain.None, EventType.State);
            // After a reconnect, every registered variable is re-read so that values missed while
            // disconnected are refreshed.
            ReadSubscriptionValues(null);
            break;
        }
      }
      catch (Exception exception)
      {
        Logger.Error("Main subscription on connection state changed exception, " + exception.Message);
      }
    }

    /// <summary>
    /// The decoded bytes start with a four-byte Int32 uncompressed length followed by the gzip
    /// stream. If those bytes give 1200, a 1200-byte buffer is filled from the decompressed stream
    /// and decoded as UTF-8.
    /// </summary>
    private static string DecompressString(string value)
    {
      var gZipBuffer = Convert.FromBase64String(value);
      using (var memoryStream = new MemoryStream())
      {
        var dataLength = BitConverter.ToInt32(gZipBuffer, 0);
        memoryStream.Write(gZipBuffer, 4, gZipBuffer.Length - 4);

        var buffer = new byte[dataLength];

        // The stream must be rewound after writing, or GZipStream would start reading at its end.
        memoryStream.Position = 0;
        using (var gZipStream = new GZipStream(memoryStream, CompressionMode.Decompress))
        {
          gZipStream.Read(buffer, 0, buffer.Length);
        }

        return Encoding.UTF8.GetString(buffer);
      }
    }

    /// <summary>
    /// One server call per level with no continuation point, returning at most 100 elements; if the
    /// server reports more, that is only logged and the rest is not listed. Parents are appended
    /// before their children, giving a depth-first list.
    /// </summary>
    private bool Browse(string relativeUrl, browseFilter filter, ref List<string> list, bool deep = true,
      bool suppressError = false)
    {
      var success = true;
      string continuation = null;
      var maxElements = string.Empty;
      try
      {
        var reply = service.Browse(null, LocaleID, ClientRequestHandle, string.Empty, relativeUrl, ref continuation,
          100, filter, maxElements, string.Empty, false, false, true,
          out var items, out var errors, out var more);

        foreach (var error in errors)
        {
          if (error != null && !suppressError)
          {
            Logger.Error("Browse error: '" + error.ID.Name + "' client:'" + ClientRequestHandle + "' relative url:'" +
                         relativeUrl + "'");
            success = false;
          }
        }

        if (more && !suppressError)
        {
          Logger.Error("Browse, the number of items on the server is greater than the maximum value to be returned, client:'" +
                       ClientRequestHandle + "' relative url:'" + relativeUrl + "'");
        }
        if (string.CompareOrdinal(reply.ClientRequestHandle + string.Empty, ClientRequestHandle) != 0 && !suppressError)
        {
          Logger.Error("Browse, the returned client handle is wrong, client:'" + ClientRequestHandle + "' relative url:'" + relativeUrl + "'");
          success = false;
        }

        foreach (var element in items)
        {
          if (element != null)
          {
            switch (filter)
            {
              case browseFilter.all:
                list.Add(element.ItemName);
                break;
              case browseFilter.branch:
                // node without children is an item so, i reject it. if it has children i accept it
                if (element.IsItem == false || element.IsItem && element.HasChildren)
                {
                  list.Add(element.ItemName);
                }
                break;
              case browseFilter.item:
                // node without children is an item so, i accept it
                if (element.IsItem)
                {
                  list.Add(element.ItemName);
                }
                break;
            }

            // Recursion follows any element with children, whatever the filter. A failure in a
            // child branch is logged there but does not change this level's result.
            if (deep && element.HasChildren)
            {
              Browse(element.ItemName, filter, ref list, true, suppressError);
            }
          }
        }
      }
      catch (Exception exception)
      {
        Logger.Error("Browse exception client:'" + ClientRequestHandle + "' relative url:'" + relativeUrl +
                     "' message:'" + exception.Message + "'");
        success = false;
      }
      return success;
    }

    /// <summary>
    /// Lists the children of relativeUrl by matching ParentId against the parent's VariableId.
    /// Entries with a Type are items; entries without one are branches. A deep browse descends
    /// into every branch, whatever the filter.
    /// </summary>
    private bool BrowseCache(string relativeUrl, browseFilter filter, ref List<string> list, bool deep = true,
      bool suppressError = false)
    {
      var success = true;

      try
      {
        // An unknown relativeUrl is only logged and returns true with the list unchanged. Children
        // come out in dictionary enumeration order, not sorted, and a node's children are listed
        // right after the node itself.
        if (staticInformationCache.ContainsKey(relativeUrl))
        {
          staticInformationCache.TryGetValue(relativeUrl, out var parent);
          foreach (var variable in staticInformationCache.Values.Where(v => v.ParentId == parent.VariableId))
          {
            if (variable.Type != null) // item
            {
              if (filter == browseFilter.all || filter == browseFilter.item)
              {
                list.Add(variable.Path);
              }
            }
            else // node
            {
              if (filter == browseFilter.all || filter == browseFilter.branch)
              {
                list.Add(variable.Path);
              }

              if (deep)
              {
                BrowseCache(variable.Path, filter, ref list);
              }
            }
          }
        }
        else
        {
          Logger.Info("Item '" + relativeUrl + "' not found in cache");
        }
      }
      catch (Exception exception)
      {
        Logger.Error("Browse internal cache exception:" + exception.Message);
        success = false;
      }
      return success;
    }

    /// <summary>
    /// Requests every property with its value for each name. A wrong echoed handle sets properties
    /// to null, which the public GetProperties checks for. Exceptions are logged and rethrown.
    /// </summary>
    private void GetProperties(string[] names, out List<ItemProperty[]> properties, bool suppressError = false)
    {
      properties = new List<ItemProperty[]>();
      var tempNames = new ItemIdentifier[names.Length];

      for (var i = 0; i < names.Length; i++)
      {
        tempNames[i] = new ItemIdentifier
        {
          ItemPath = string.Empty,
          ItemName = names[i]
        };
      }

      try
      {
        // The three true flags ask for all properties, their values and error texts.
        var result = service.GetProperties(tempNames, null, LocaleID, ClientRequestHandle, string.Empty, true, true, true, out var reply, out var opcError);
        foreach (var error in opcError)
        {
          if (error != null && !suppressError)
          {
            Logger.Error("GetProperties error '" + ClientRequestHandle + "', '" + error.ID.Name + "' '" + reply[0].ItemName + "'");
          }
        }
        if (string.CompareOrdinal(result.ClientRequestHandle + string.Empty, ClientRequestHandle) != 0)
        {
          Logger.Error("GetProperties '" + ClientRequestHandle + "', the returned client handle is wrong");
          properties = null;
          return;
        }
        properties.AddRange(reply.Select(list => list.Properties));
      }
      catch (Exception exception)
      {
        Logger.Error("GetProperties '" + ClientRequestHandle + "', exception " + exception.Message);
        throw;
      }
    }

    /// <summary>
    /// MaxAge is left unspecified, so the server chooses where values come from. Item errors are
    /// logged unless suppressed, and a wrong echoed handle is only logged; values are returned
    /// either way. Exceptions are logged and rethrown to every Read overload.
    /// </summary>
    private void Read(string[] names, out List<ItemValue> values, bool suppressError = false)
    {
      values = new List<ItemValue>();
      var items = new ReadRequestItemList
      {
        Items = new ReadRequestItem[names.Length]
      };
      var options = new RequestOptions();

      for (var i = 0; i < names.Length; i++)
      {
        items.Items[i] = new ReadRequestItem
        {
          ItemPath = string.Empty,
          ItemName = names[i],
          MaxAgeSpecified = false
        };
      }

      options.ReturnItemName = true;
      options.ReturnItemTime = true;
      options.ReturnErrorText = true;
      options.ReturnDiagnosticInfo = true;
      options.LocaleID = LocaleID;
      options.ClientRequestHandle = ClientRequestHandle;
      try
      {
        var result = service.Read(options, items, out var reply, out var errors);
        foreach (var error in errors)
        {
          if (error != null && !suppressError)
          {
            Logger.Error("Read OPC error '" + error.ID.Name + "' '" + error.Text + "' '" + string.Join(", ", names) + "'");
          }
        }
        if (string.CompareOrdinal(result.ClientRequestHandle + string.Empty, ClientRequestHandle) != 0)
        {
          Logger.Error("Read '" + ClientRequestHandle + "', the returned client handle is wrong '" + string.Join(", ", names) + "'");
        }
        // Takes exactly names.Length reply items by index, so the reply must hold at least one
        // item per requested name.
        values.AddRange(names.Select((t, i) => reply.Items[i]));
      }
      catch (Exception exception)
      {
        Logger.Error("Read '" + ClientRequestHandle + "' '" + string.Join(", ", names) + "', exception " + exception.Message);
        throw;
      }
    }

    /// <summary>
    /// Result starts as Success and is overwritten by invalid handles or an exception. On an
    /// exception the empty array is returned, so the caller gets no lists.
    /// </summary>
    private SubscribePolledRefreshReplyItemList[] SubscriptionPolledRefreshInt(string[] serverSubHandles,
      uint holdTime, uint waitTime, out Subscription.Result result)
    {
      result = Subscription.Result.Success;
      var items = new SubscribePolledRefreshReplyItemList[0];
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


        var serverTime = DateTime.Now;
        // The hold time is the local clock plus holdTime milliseconds: with holdTime 500 the
        // server is asked to hold the reply until 500 ms after now. The false flag asks for
        // changed items only rather than all items.
        var reply = service.SubscriptionPolledRefresh(options, serverSubHandles, serverTime.AddMilliseconds(holdTime), true, (int) waitTime, false, out var invalidSubscriptionHandles, out items, out var errors,
          out var bufferOverflow);

        foreach (var error in errors)
        {
          if (error != null)
          {
            Logger.Error("SubscriptionPolledRefresh OPC error " + error.ID.Name + " " + error.Text);
          }
        }

        // Any invalid handle marks the whole call InvalidServerHandles, while the valid
        // subscriptions' data is still returned.
        if (invalidSubscriptionHandles.Length != 0)
        {
          result = Subscription.Result.InvalidServerHandles;
          foreach (var handle in invalidSubscriptionHandles)
          {
            Logger.Error("SubscriptionPolledRefresh '" + ClientRequestHandle + "', server handle '" + handle +
                         "' invalid");
          }
        }

        if (bufferOverflow)
        {
          Logger.Error("SubscriptionPolledRefresh '" + ClientRequestHandle + "', server data buffer overflow");
        }
        if (string.CompareOrdinal(reply.ClientRequestHandle + string.Empty, ClientRequestHandle) != 0)
        {
          Logger.Error("SubscriptionPolledRefresh '" + ClientRequestHandle + "', returned client handle is wrong");
        }
      }
      catch (WebException exception)
      {
        Logger.Error("SubscriptionPolledRefresh '" + ClientRequestHandle + "', web exception, " + exception.Message);
        // Web failures are mapped to connect failure, timeout, or unknown web exception, which
        // lets the caller choose its reaction by cause.
        switch (exception.Status)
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
      catch (Exception exception)
      {
        Logger.Error("SubscriptionPolledRefresh '" + ClientRequestHandle + "', exception, " + exception.Message);
        result = Subscription.Result.UnknownException;
      }
      return items;
    }

    #region PRIVATE CLASS MEMBERS

    /// <summary>
    /// Filled only by LoadStaticInformationCache and keyed by item path; while empty, browsing and
    /// static properties go to the server.
    /// </summary>
    private readonly ConcurrentDictionary<string, CacheVariable> staticInformationCache =
      new ConcurrentDictionary<string, CacheVariable>();

    private readonly List<Tuple<string, string>> information = new List<Tuple<string, string>>();

    /// <summary>
    /// Static, so one logger is shared by this class and its subclasses.
    /// </summary>
    protected static readonly Logger Logger = LogManager.GetCurrentClassLogger();
    /// <summary>
    /// One proxy for all requests with a timeout of 10000; Init sets its URL, credentials and
    /// PreAuthenticate.
    /// </summary>
    private readonly Service service = new Service {Timeout = 10000};

    #endregion
  }
}
