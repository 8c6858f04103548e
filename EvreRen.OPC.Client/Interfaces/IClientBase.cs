using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using EvreRen.Common;
using EvreRen.PhysicalQuantity;

namespace EvreRen.OPC.Client.Interfaces
{
    /// <summary>
    ///     Represent the OPC client base class used to wrap the corresponding OPC classic server access methods
    /// </summary>
    public interface IClientBase
    {
        /// <summary>
        ///     Defines the event to be catched when the connection state changes
        /// </summary>
        event ConnectionStateChangedEventHandler ConnectionStateChanged;

        /// <summary>
        ///     A client string representing the the client handle
        /// </summary>
        string ClientRequestHandle { get; set; }

        /// <summary>
        ///     A list of (property, value) pairs with general information about the client
        /// </summary>
        List<Tuple<string, string>> Information { get; }

        /// <summary>
        ///     A servers url
        /// </summary>
        /// <remarks>HTTP, HTTPS, OPCUA.HTTPS</remarks>
        string ServerUrl { get; }

        /// <summary>
        ///     The username
        /// </summary>
        string UserName { get; }

        /// <summary>
        ///     The password
        /// </summary>
        string Password { get; }

        /// <summary>
        ///     Returns or sets the sampling rate for all variables during browse
        /// </summary>
        /// <remarks>
        ///     0 means that the scan process tells the subscribing object the fastest rate it
        ///     can obtain the data. This rate can vary since the scan rate may
        ///     change and the assigned scan rate may not be used. It can be
        ///     overridden on AddVariable
        /// </remarks>
        int SamplingRate { get; set; }

        /// <summary>
        ///     Gets and sets the clientside polling rate of all the variables during browse
        /// </summary>
        int SubscriptionPingRate { get; set; }

        /// <summary>
        ///     A PhysicalQuantity Manager
        /// </summary>
        Manager QuantityManager { get; set; }

        /// <summary>
        ///     Verifies the connection state
        /// </summary>
        bool IsOnline { get; }

        /// <summary>
        ///     Any server error message that was raised
        /// </summary>
        string ErrorMessage { get; }

        /// <summary>
        ///     The number of variables existing in the client
        /// </summary>
        int NumberOfVariables { get; }

        #region methods

        /// <summary>
        ///     Adds the variables to scan list.
        /// </summary>
        /// <param name="variable">The <see cref="IVariable" /></param>
        void AddVariable(IVariable variable);

        /// <summary>
        ///     Browses all subitems and subbranches according to a given relative url and returns the item and  branch names in
        ///     given list.
        /// </summary>
        /// <remarks>
        ///     Status code is delivered as HRESULT back
        /// </remarks>
        /// <param name="relativeUrl">The relative url.</param>
        /// <param name="list">A reference to the list of strings.</param>
        /// <param name="deep">If true, traverse through the full device tree.</param>
        /// <param name="suppressError">Suppress the server error if true.</param>
        /// <returns>True, if the given relative url is valid and the method</returns>
        bool BrowseAll(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false);

        /// <summary>
        ///     Browses all subbranches according to a given relative url and returns the branch names in the given list.
        /// </summary>
        /// <remarks>
        ///     Status code is delivered as HRESULT back
        /// </remarks>
        /// <param name="relativeUrl">The relative url.</param>
        /// <param name="list">A reference to the list of strings.</param>
        /// <param name="deep">If true, traverse through the full device tree.</param>
        /// <param name="suppressError">Suppress the server error if true.</param>
        /// <returns>True, if the given relative url is valid and the method</returns>
        bool BrowseDomains(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false);

        /// <summary>
        ///     Browses all subitems according to a given relative url and returns the item names in the given list.
        /// </summary>
        /// <remarks>
        ///     Status code is delivered as HRESULT back
        /// </remarks>
        /// <param name="relativeUrl">The relative url.</param>
        /// <param name="list">A reference to the list of strings.</param>
        /// <param name="deep">If true, traverse through the full device tree.</param>
        /// <param name="suppressError">Suppress the server error if true.</param>
        /// <returns>True, if the given relative url is valid and the method</returns>
        bool BrowseItems(string relativeUrl, ref List<string> list, bool deep = true, bool suppressError = false);

        /// <summary>
        ///     Creates a <see cref="IVariable" /> with the given name
        /// </summary>
        /// <param name="name">The luuid</param>
        /// <param name="suppressError">Suppress the server error if true.</param>
        /// <returns>A <see cref="IVariable" /></returns>
        IVariable CreateVariable(string name, bool suppressError = false);

        /// <summary>
        ///     Deletes the variable.
        /// </summary>
        /// <param name="variable">The <see cref="IVariable" /> to delete.</param>
        void DeleteVariable(IVariable variable);

        /// <summary>
        ///     Executes the method.
        /// </summary>
        /// <param name="methodPath">The method path.</param>
        /// <param name="methodArguments">The method arguments.</param>
        void ExecuteMethod(string methodPath, FunctionParameter[] methodArguments);

        /// <summary>
        ///     Gets the list of variable's static or dynamic properties and values.
        /// </summary>
        /// <param name="name">The variable's relative name.</param>
        /// <param name="properties">The <see cref="PropertyData" /> list to update.</param>
        /// <param name="kind">Get static or dynamic properties (and values)</param>
        /// <param name="suppressError">Suppress the server error if true.</param>
        /// <returns><c>true</c> if sucessful, otherwise <c>false</c></returns>
        /// <remarks>Specific for OPC-Classic servers</remarks>
        bool GetProperties(string name, out List<PropertyData> properties, PropertyValues kind, bool suppressError = false);

        /// <summary>
        ///     Creates a server subscription for the given item names.
        /// </summary>
        /// <param name="names">The item names.</param>
        /// <param name="subscriptionPingRate">The clientside polling rate.</param>
        /// <param name="samplingRate">The sampling rate.</param>
        /// <param name="deadband">The dead band.</param>
        /// <param name="enableBuffering">Whether buffering is enabled.</param>
        /// <returns>The server subscription handle</returns>
        string Subscribe(string[] names, int subscriptionPingRate, int samplingRate, float deadband, bool enableBuffering);

        /// <summary>
        ///     Cancels the server subscription with the given handle.
        /// </summary>
        /// <param name="serverSubscriptionHandle">The server subscription handle.</param>
        void SubscriptionCancel(string serverSubscriptionHandle);

        /// <summary>
        ///     Initializes the client
        /// </summary>
        /// <param name="applicationName">The name of the application</param>
        /// <param name="serverUrl">A servers url</param>
        /// <param name="clientRequestHandle">The name of the client request handle</param>
        /// <param name="userName">The user name of the logged in client</param>
        /// <param name="password">The password of the logged in client</param>
        /// <param name="securityMode">The protocol security mode.</param>
        /// <param name="securityPolicy">The protocol security policy.</param>
        /// <param name="authenticationMode">The authentication mode.</param>
        /// <param name="certificateFile">The certificate file to use if the OPC protocol is OPCUA with TLS with a certificate authentication policy.</param>
        /// <param name="autoAcceptUntrustedCertificates">Accept the certificate callback.</param>
        /// <param name="browseOnly">If true, then only browse methods and <see cref="LoadStaticInformationCache" /> methods are supported.</param>
        /// <param name="checkDomain">If true, check the served domain names with the client loaded ones.</param>
        /// <param name="eventHandling">For event handling of the client, null if none.</param>
        /// <param name="historyDataHandling">For history data handling of the client, null if none.</param>
        /// <returns>true if the client has been initialized sucessfully, false</returns>
        bool Init(string applicationName, string serverUrl, string clientRequestHandle, string userName, string password, bool browseOnly = false, IEventHandling eventHandling = null, IHistoryDataHandling historyDataHandling = null, SecurityMode securityMode = SecurityMode.None, SecurityPolicy securityPolicy = SecurityPolicy.None, AuthenticationMode authenticationMode = AuthenticationMode.Anonymous, string certificateFile = null, bool autoAcceptUntrustedCertificates = false, bool checkDomain = true);

        /// <summary>
        ///     Loads the static information cache containing a subset of variables as specified by the given path.
        /// </summary>
        /// <param name="cacheVariablePath">The relative path to variables to read into cache.</param>
        /// <param name="clear">if set to <c>true</c> [clear] the static cache first</param>
        /// <param name="suppressError">Suppress the server error if true.</param>
        /// <returns>
        ///     A dictionary over the variables (and their names as the keys) containing only static properties
        /// </returns>
        ConcurrentDictionary<string, CacheVariable> LoadStaticInformationCache(string cacheVariablePath, bool clear = false, bool suppressError = false);

        /// <summary>
        ///     Loads the dynamic values cache for the specified variables.
        /// </summary>
        /// <param name="names">The variables names.</param>
        /// <returns><c>true</c> if successful, otherwise <c>false</c></returns>
        bool LoadDynamicValuesCache(List<string> names);

        /// <summary>
        ///     Read value for an item with the given name.
        /// </summary>
        /// <param name="name">The item's name.</param>
        /// <param name="value"><see cref="ItemData" /> structure.</param>
        /// <param name="suppressError">Suppress the server error if true.</param>
        /// <remarks>Status code is delivered as HRESULT back</remarks>
        /// <returns>true if sucessful, otherwise false</returns>
        bool Read(string name, out ItemData value, bool suppressError = false);

        /// <summary>
        ///     Read the values of all variables in the subscriptions provided.
        /// </summary>
        /// <param name="variables">The variables of a subscription</param>
        void ReadSubscriptionValues(IEnumerable<IVariable> variables);

        /// <summary>
        ///     Returns the value for net changed variables in all given subscriptions.
        /// </summary>
        /// <param name="serverSubHandles">Name of the subscriptions</param>
        /// <param name="holdTime">Time to wait for rapid change of data (debouncing)</param>
        /// <param name="waitTime">Blocking wait time</param>
        /// <param name="result">Polling state of all subscriptions.</param>
        /// <returns>
        ///     The list of item values for all subscriptions. If returned more data could be available on the server.
        ///     State of single items can have been changed.
        ///     The value of single items have changed.
        ///     The list of item values is empty if there are no more return values.
        /// </returns>
        List<ItemData[]> SubscriptionPolledRefresh(string[] serverSubHandles, uint holdTime, uint waitTime, out Subscription.Result result);

        /// <summary>
        ///     Read process data history for the given variable
        /// </summary>
        /// <param name="variable">The <see cref="IVariable" /> to read</param>
        /// <param name="timeStampStart">The start time</param>
        /// <param name="timeStampEnd">The end time</param>
        /// <param name="thinOut">Whether to thin out or not</param>
        void ReadHistory(IVariable variable, DateTime? timeStampStart, DateTime? timeStampEnd, bool thinOut);

        /// <summary>
        ///     Remove a variable from scan-list.
        /// </summary>
        /// <param name="variable">The <see cref="IVariable" /> to remove.</param>
        void RemoveVariable(IVariable variable);

        /// <summary>
        ///     Enables event processing of this client if there are items
        ///     present in the sampled list.
        /// </summary>
        /// <remarks>
        ///     Must be activated before any event is processed.
        ///     ie. no event will be raised if not activated.
        /// </remarks>
        void Start();

        /// <summary>
        ///     Disables event processing of this client.
        /// </summary>
        void Stop();

        /// <summary>
        ///     Invalidates all associated object references.
        /// </summary>
        void Term();

        /// <summary>
        ///     Write value for an item with the given name.
        /// </summary>
        /// <param name="name">The items's name.</param>
        /// <param name="value">The value to write.</param>
        /// <param name="suppressError">Suppress the server error if true.</param>
        /// <remarks>Status code is delivered as HRESULT back</remarks>
        /// <returns>true if no error</returns>
        bool Write(string name, object value, bool suppressError = false);

        /// <summary>
        ///     Write the given values to the items with the given names.
        /// </summary>
        /// <param name="names">The names.</param>
        /// <param name="values">The field values.</param>
        /// <param name="suppressError">Suppress the server error if true.</param>
        /// <remarks>Status code is delivered as HRESULT back</remarks>
        /// <returns>true if no error</returns>
        bool Write(string[] names, object[] values, bool suppressError = false);

        /// <summary>
        ///     Read the actual values for the given names of items.
        /// </summary>
        /// <param name="names">The names.</param>
        /// <param name="values">The field values.</param>
        void ReadValues(string[] names, out object[] values);

        /// <summary>
        ///     Updates the identity of the client
        /// </summary>
        /// <param name="authenticationMode">Identity type.</param>
        /// <param name="userName">Username.</param>
        /// <param name="password">Password.</param>
        /// <param name="certificateFile">Certificate file.</param>
        void UpdateUserIdentity(AuthenticationMode authenticationMode, string userName, string password, string certificateFile = null);
        #endregion
    }
}
