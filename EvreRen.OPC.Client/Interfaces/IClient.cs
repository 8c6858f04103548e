using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using EvreRen.Common;
using EvreRen.PhysicalQuantity;

namespace EvreRen.OPC.Client.Interfaces
{
    /// <summary>
    ///     Represents an OPC Client
    /// </summary>
    public interface IClient
    {
        /// <summary>
        ///     Defines the event to be catched when the connection state changes
        /// </summary>
        event ConnectionStateChangedEventHandler ConnectionStateChanged;

        /// <summary>
        ///     The cascade domains of a given unit
        /// </summary>
        /// <param name="unitID">The unitID</param>
        /// <returns>A list of strings representing the cascade domains</returns>
        List<string> GetCascadeDomains(int unitID);

        /// <summary>
        ///     A client string representing the the client handle
        /// </summary>
        string ClientRequestHandle { get; set; }

        /// <summary>
        ///     A list of (property, value) pairs with general information about the client
        /// </summary>
        List<Tuple<string, string>> Information { get; }

        /// <summary>
        ///     An array of strings representing the mediums of sensor
        /// </summary>
        string[] Mediums { get; }

        /// <summary>
        ///     A dictionary that maps each medium name to a list liquid names for a sensor
        /// </summary>
        IDictionary<string, IList<string>> MediumsToLiquids { get; }

        /// <summary>
        ///     The number of temperatur ports of a controller
        /// </summary>
        int NumberOfTemperaturePorts { get; }

        /// <summary>
        ///     A string representing the path to the procedure
        /// </summary>
        string ProcedurePath { get; set; }

        /// <summary>
        ///     A string representing the sensor category
        /// </summary>
        string SensorCategory { get; set; }

        /// <summary>
        ///     An array of ints representing the sensor indices
        /// </summary>
        int[] SensorsIndices { get; }

        /// <summary>
        ///     An array of strings representing the sensor types
        /// </summary>
        string[] SensorTypes { get; }

        /// <summary>
        ///     An array of ints representing all considered units
        /// </summary>
        int[] Units { get; set; }

        /// <summary>
        ///     A servers url
        /// </summary>
        /// <remarks>HTTP, HTTPS, OPCUA.HTTPS</remarks>
        string ServerUrl { get; }

        /// <summary>
        ///     A PhysicalQuantity Manager
        /// </summary>
        Manager QuantityManager { get; set; }

        /// <summary>
        ///     An array of tuples of (int, string, string) that represent each unit's internal, external and offline domain names
        /// </summary>
        Tuple<int, string, string>[] InternalNames { get; }

        /// <summary>
        ///     An array of tuples of (int, string, string) that represent each unit's internal, external and offline domain names
        /// </summary>
        Tuple<int, string, string>[] ExternalNames { get; }

        /// <summary>
        ///     An array of tuples of (int, string, string) that represent each unit's internal, external and offline domain names
        /// </summary>
        Tuple<int, string, string>[] ExternalIONames { get; }

        /// <summary>
        ///     An array of tuples of (int, string, string) that represent each unit's internal, external and offline domain names
        /// </summary>
        Tuple<int, string, string>[] OfflineNames { get; }

        /// <summary>
        ///     The user name of the logged in client
        /// </summary>
        string UserName { get; }

        /// <summary>
        ///     Returns or sets the sampling rate for all variables during browse
        ///     <para>
        ///         0 means that the scan process tells the subscribing object the fastest rate it
        ///         can obtain the data. This rate can vary since the scan rate may
        ///         change and the assigned scan rate may not be used. It can be
        ///         overridden on AddVariable
        ///     </para>
        /// </summary>
        int SamplingRate { get; set; }

        /// <summary>
        ///     Gets and sets the clientside polling rate of all the variables during browse
        /// </summary>
        int SubscriptionPingRate { get; set; }

        #region methods

        /// <summary>
        ///     Browses all subitems and subbranches according to a given relative url and returns the item and  branch names in given list.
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
        /// <param name="name">The name</param>
        /// <param name="suppressError">Suppress the server error if true.</param>
        /// <returns>A <see cref="IVariable" /></returns>
        IVariable CreateVariable(string name, bool suppressError = false);

        /// <summary>
        ///     Deletes a <see cref="IVariable" />
        /// </summary>
        /// <param name="variable">The <see cref="IVariable" /> to delete.</param>
        void DeleteVariable(IVariable variable);

        /// <summary>
        ///     Adds a variable to the scan-list
        /// </summary>
        /// <param name="variable">The <see cref="IVariable" /> to add</param>
        void AddVariable(IVariable variable);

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
        ///     Determines whether [is controller procedure available] [the specified domain name].
        /// </summary>
        /// <param name="domainName">Name of the domain.</param>
        /// <returns>
        ///     <c>true</c> if [is controller procedure available] [the specified domain name]; otherwise, <c>false</c>.
        /// </returns>
        bool ControllerAvailableProcedure(string domainName);

        /// <summary>
        ///     Determines whether [is sensor procedure available] [the specified domain name].
        /// </summary>
        /// <param name="domainName">Name of the domain.</param>
        /// <returns>
        ///     <c>true</c> if [is sensor procedure available] [the specified domain name]; otherwise, <c>false</c>.
        /// </returns>
        bool SensorAvailableProcedure(string domainName);

        /// <summary>
        ///     Determines whether [is controller available] [the specified unit ID].
        /// </summary>
        /// <param name="unitID">The unit ID.</param>
        /// <param name="deviceName">Name of the device.</param>
        /// <returns>
        ///     <c>true</c> if [is controller available] [the specified unit ID]; otherwise, <c>false</c>.
        /// </returns>
        bool ControllerAvailableUnit(int unitID, string deviceName);

        /// <summary>
        ///     Determines whether [is controller available] [the specified unit ID].
        /// </summary>
        /// <param name="unitIDs">The unit I ds.</param>
        /// <param name="deviceName">Name of the device.</param>
        /// <returns>
        ///     <c>true</c> if [is controller available] [the specified unit ID]; otherwise, <c>false</c>.
        /// </returns>
        bool ControllerAvailableUnit(int[] unitIDs, string deviceName);

        /// <summary>
        ///     Gets a concatenated string, (deviceType + "$" + deviceCategory) representing the controller type for a unit with the given unitID.
        /// </summary>
        /// <param name="unitID">The unit ID.</param>
        /// <param name="deviceName">Name of the device.</param>
        /// <returns>A concatenated string, (deviceType + "$" + deviceCategory) representing the controller type for a unit with the given unitID.</returns>
        string DeviceControllerTypeUnit(int unitID, string deviceName);

        /// <summary>
        ///     Gets list of concatenated strings, (deviceType + "$" + deviceCategory) representing the controller type for a unit with the given unitID.
        /// </summary>
        /// <param name="unitIDs">An array of unit IDs.</param>
        /// <param name="deviceName">Name of the device.</param>
        /// <returns>
        ///     An array of concatenated strings, (deviceType + "$" + deviceCategory) representing the controller type for all unit with the given unitIDs.
        /// </returns>
        string DeviceControllerTypeUnit(int[] unitIDs, string deviceName);

        /// <summary>
        ///     Gets a concatenated string, (deviceType + "$" + deviceCategory) representing the type for a sensor with the given unitID.
        /// </summary>
        /// <param name="unitID">The unit ID.</param>
        /// <param name="deviceName">Name of the device.</param>
        /// <returns>A concatenated string, (deviceType+"$"+deviceCategory) representing the type for a sensor with the given unitID.</returns>
        string DeviceSensorTypeUnit(int unitID, string deviceName);

        /// <summary>
        ///     Gets list of concatenated strings, (deviceType + "$" + deviceCategory) representing the type for a sensor with the given unitID.
        /// </summary>
        /// <param name="unitIDs">An array of unit IDs.</param>
        /// <param name="deviceName">Name of the device.</param>
        /// <returns>A list of concatenated strings, (deviceType+"$"+deviceCategory) representing the type for a sensor with the given unitID.</returns>
        string DeviceSensorTypeUnit(int[] unitIDs, string deviceName);

        /// <summary>
        ///     Determines whether [is device sub domain available] [the specified unit ID].
        /// </summary>
        /// <param name="unitID">The unit ID.</param>
        /// <param name="domainName">Name of the domain.</param>
        /// <param name="subDomainName">Name of the sub domain.</param>
        /// <returns>
        ///     <c>true</c> if [is device sub domain available] [the specified unit ID]; otherwise, <c>false</c>.
        /// </returns>
        bool DeviceSubDomainAvailableUnit(int unitID, string domainName, string subDomainName);

        /// <summary>
        ///     Determines whether [is device sub domain available] [the specified unit ID].
        /// </summary>
        /// <param name="unitIDs">The unit I ds.</param>
        /// <param name="domainName">Name of the domain.</param>
        /// <param name="subDomainName">Name of the sub domain.</param>
        /// <returns>
        ///     <c>true</c> if [is device sub domain available] [the specified unit ID]; otherwise, <c>false</c>.
        /// </returns>
        bool DeviceSubDomainAvailableUnit(int[] unitIDs, string domainName, string subDomainName);

        /// <summary>
        ///     Executes the method.
        /// </summary>
        /// <param name="methodPath">The method path.</param>
        /// <param name="methodArguments">The method arguments.</param>
        void ExecuteMethod(string methodPath, FunctionParameter[] methodArguments);

        /// <summary>
        ///     Loads the static information cache related to a subset of OPC variables as specified by the given path.
        /// </summary>
        /// <param name="cacheVariablePath">The relative path to OPC variables to read into the cache.</param>
        /// <param name="clear">if set to <c>true</c> [clear] the static cache first then reads the OPC variables, otherwise not.</param>
        /// <param name="suppressError">Suppress the server error if true.</param>
        /// <returns>
        ///     A dictionary over the OPC variables with a <see cref="CacheVariable" /> containing only static properties.
        /// </returns>
        ConcurrentDictionary<string, CacheVariable> LoadStaticInformationCache(string cacheVariablePath, bool clear = false, bool suppressError = false);

        /// <summary>
        ///     Loads the dynamic values cache for the specified list of variable names.
        /// </summary>
        /// <param name="names">The list of variable names.</param>
        /// <returns><c>true</c> if successful, otherwise <c>false</c></returns>
        bool LoadDynamicValuesCache(List<string> names);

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
        ///     Read item value for an item with the given name.
        /// </summary>
        /// <param name="name">The item's name.</param>
        /// <param name="value"><see cref="ItemData" /> structure.</param>
        /// <param name="suppressError">Suppress the server error if true.</param>
        /// <remarks>Status code is delivered as HRESULT back</remarks>
        /// <returns>true if no error</returns>
        bool Read(string name, out ItemData value, bool suppressError = false);

        /// <summary>
        ///     Determines whether [is sensor available] [the specified unit ID].
        /// </summary>
        /// <param name="unitID">The unit ID.</param>
        /// <param name="sensorName">Name of the sensor.</param>
        /// <returns><c>true</c> if [is sensor available] [the specified unit ID]; otherwise, <c>false</c>.</returns>
        bool SensorAvailableUnit(int unitID, string sensorName);

        /// <summary>
        ///     Determines whether [is sensor available] [the specified unit ID].
        /// </summary>
        /// <param name="unitIDs">The unit I ds.</param>
        /// <param name="sensorName">Name of the sensor.</param>
        /// <returns><c>true</c> if [is sensor available] [the specified unit ID]; otherwise, <c>false</c>.</returns>
        bool SensorAvailableUnit(int[] unitIDs, string sensorName);

        /// <summary>
        ///     Writes the specified value to the item with the given name.
        /// </summary>
        /// <param name="name">The items's name.</param>
        /// <param name="value">The value to write.</param>
        /// <param name="suppressError">Suppress the server error if true.</param>
        /// <remarks>Status code is delivered as HRESULT back</remarks>
        /// <returns>true if no error</returns>
        bool Write(string name, object value, bool suppressError = false);

        /// <summary>
        ///     Writes the given values to the items with the given names.
        /// </summary>
        /// <param name="names">The items' names.</param>
        /// <param name="values">The values to write.</param>
        /// <param name="suppressError">Suppress the server error if true.</param>
        /// <remarks>Status code is delivered as HRESULT back</remarks>
        /// <returns>true if no error</returns>
        bool Write(string[] names, object[] values, bool suppressError = false);

        /// <summary>
        ///     Reads process data history for the specified variable
        /// </summary>
        /// <param name="variable">The <see cref="IVariable" /> to read fromt</param>
        /// <param name="from">The start time</param>
        /// <param name="to">The end time</param>
        /// <param name="thinOut">Whether to thin out or not</param>
        void ReadHistory(IVariable variable, DateTime? from, DateTime? to, bool thinOut);

        /// <summary>
        ///     Determines whether [is device available] [the specified unit ID].
        /// </summary>
        /// <param name="unitID">The unit ID.</param>
        /// <param name="deviceName">Name of the device.</param>
        /// <returns><c>true</c> if [is device available] [the specified unit ID]; otherwise, <c>false</c>.</returns>
        bool DeviceAvailableUnit(int unitID, string deviceName);

        /// <summary>
        ///     Determines whether [is device available] [the specified unit ID].
        /// </summary>
        /// <param name="unitIDs">The unit I ds.</param>
        /// <param name="deviceName">Name of the device.</param>
        /// <returns><c>true</c> if [is device available] [the specified unit ID]; otherwise, <c>false</c>.</returns>
        bool DeviceAvailableUnit(int[] unitIDs, string deviceName);

        /// <summary>
        ///     Raises an event on the server
        /// </summary>
        /// <param name="message">The event message</param>
        /// <param name="arguments">The event arguments</param>
        /// <param name="level">The event level</param>
        /// <param name="identifiers">The event identifiers</param>
        /// <param name="logicalPath">The logical path</param>
        /// <param name="physicalPath">The physical path</param>
        /// <param name="domain">The event domain</param>
        /// <param name="eventType">The event type</param>
        /// <param name="timestamp">The source timestamp</param>
        void RaiseEvent(string message, object[] arguments, Level level, Guids identifiers, string logicalPath = "", string physicalPath = "", Domain domain = Domain.System, EventType eventType = EventType.Status, DateTime timestamp = default(DateTime));
        #endregion
    }
}
