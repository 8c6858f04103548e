/*
 * Provides an IClientBase implementation that never contacts a server, so the OPC client layer can
 * run without a connection. Every method is a no-op. Boolean calls report success, and calls that
 * return objects or arrays give null. Out parameters are set to null, a default ItemData or a
 * Success result. Settable properties only store what they are given, the getter-only ones are
 * never assigned and stay null, and ConnectionStateChanged is never raised.
 */
using EvreRen.Common;
using EvreRen.OPC.Client;
using EvreRen.OPC.Client.Interfaces;
using EvreRen.PhysicalQuantity;
using NLog;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;

namespace EvreRen.OPC.Client.Mock
{
    public class ClientMockBase : IClientBase
    {
        public event ConnectionStateChangedEventHandler ConnectionStateChanged;
        public string ClientRequestHandle { get; set; }
        public List<Tuple<string, string>> Information { get; }
        public bool IsOnline { get; set; }
        public string ErrorMessage { get; private set; }
        /// <summary>
        /// Fixed at zero because AddVariable keeps nothing.
        /// </summary>
        public int NumberOfVariables => 0;
        public string ServerUrl { get; }
        public Manager QuantityManager { get; set; }
        public string UserName { get; }
        public string Password { get; }
        public int SamplingRate { get; set; }
        public int SubscriptionPingRate { get; set; }

        public void AddVariable(IVariable variable)
        {
        }

        public bool BrowseAll(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false) => true;

        public bool BrowseDomains(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false) => true;

        public bool BrowseItems(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false) => true;

        /// <summary>
        /// Returns null, so callers that create variables through this client must handle a null
        /// variable.
        /// </summary>
        public IVariable CreateVariable(string name, bool suppressError = false) => null;

        public void DeleteVariable(IVariable variable)
        {
        }

        public void ExecuteMethod(string methodPath, FunctionParameter[] methodArguments)
        {
        }

        /// <summary>
        /// Reports success while handing back a null list, so code that uses the list after a true
        /// result has to check it for null first.
        /// </summary>
        public bool GetProperties(string name, out List<PropertyData> properties, PropertyValues kind, bool suppressError = false)
        {
            properties = null;
            return true;
        }

        public string Subscribe(string[] names, int subscriptionPingRate, int samplingRate, float deadband, bool enableBuffering) => null;

        public void SubscriptionCancel(string serverSubscriptionHandle)
        {
        }

        /// <summary>
        /// Stores none of its arguments, so ServerUrl, UserName and Password stay null after a
        /// successful Init.
        /// </summary>
        public bool Init(string applicationName, string serverUrl, string clientRequestHandle, string userName, string password, bool browseOnly = false, IEventHandling eventHandling = null, IHistoryDataHandling historyDataHandling = null, SecurityMode securityMode = SecurityMode.None, SecurityPolicy securityPolicy = SecurityPolicy.None, AuthenticationMode authenticationMode = AuthenticationMode.Anonymous, string certificateFile = null, bool autoAcceptUntrustedCertificates = false, bool checkDomain = true) => true;

        public bool Read(string name, out ItemData value, bool suppressError = false)
        {
            // A freshly constructed ItemData; VariableUA.ReadValue copies its quality, timestamp
            // and value as they are.
            value = new ItemData { };
            return true;
        }

        public void ReadSubscriptionValues(IEnumerable<IVariable> variables)
        {
        }

        /// <summary>
        /// Reports Success alongside a null list, so the result alone does not tell this apart from
        /// a real refresh.
        /// </summary>
        public List<ItemData[]> SubscriptionPolledRefresh(string[] serverSubHandles, uint holdTime, uint waitTime, out Subscription.Result result)
        {
            result = Subscription.Result.Success;
            return null;
        }

        public void ReadHistory(IVariable variable, DateTime? timeStampStart, DateTime? timeStampEnd, bool thinOut)
        {
        }

        public void RemoveVariable(IVariable variable)
        {
        }

        public void Start()
        {
        }

        public void Stop()
        {
        }

        public void UpdateUserIdentity(AuthenticationMode authenticationMode, string userName, string password, string certificateFile = null)
        {
        }

        public void Term()
        {
        }

        public bool Write(string name, object value, bool suppressError = false) => true;

        public bool Write(string[] names, object[] values, bool suppressError = false) => true;

        public bool LoadDynamicValuesCache(List<string> names) => true;

        /// <summary>
        /// Returns null rather than an empty dictionary.
        /// </summary>
        public ConcurrentDictionary<string, CacheVariable> LoadStaticInformationCache(string cacheVariablePath, bool clear = false, bool suppressError = false) => null;

        /// <summary>
        /// Sets values to null rather than to an empty array.
        /// </summary>
        public void ReadValues(string[] names, out object[] values)
        {
            values = null;
        }
    }
}
