namespace EvreRen.OPC.Client
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Globalization;
    using System.Linq;
    using System.Text.RegularExpressions;
    using EvreRen.Common;
    using EvreRen.OPC.Client.Interfaces;
    using NLog;

    /// <summary>
    /// Browses the server namespace per unit and caches the results in lists and arrays, which are
    /// filled on first use and kept for the lifetime of this instance. Changing Units or
    /// ProcedurePath afterwards does not rebuild anything that is already cached.
    /// </summary>
    public class ClientFunctions
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// The available external io names.
        /// </summary>
        private Tuple<int, string, string>[] availableExternalIONames;

        /// <summary>
        /// The available external names.
        /// </summary>
        private Tuple<int, string, string>[] availableExternalNames;

        /// <summary>
        /// The available internal names.
        /// </summary>
        private Tuple<int, string, string>[] availableInternalNames;

        /// <summary>
        /// The available offline names.
        /// </summary>
        private Tuple<int, string, string>[] availableOfflineNames;

        /// <summary>
        /// The setup identifiers.
        /// </summary>
        private readonly ConcurrentDictionary<int, Guid> setupIdentifiers = new ConcurrentDictionary<int, Guid>();

        /// <summary>
        /// Initializes a new instance of the <see cref="ClientFunctions"/> class.
        /// </summary>
        /// <param name="client">
        /// The client.
        /// </param>
        public ClientFunctions(IClientBase client)
        {
            // The client is fixed for the lifetime of the instance, and every browse, read and
            // property call in this class goes through it.
            this.Client = client;
        }

        /// <summary>
        /// Builds a list of cascade controller names that are part of the given unit.
        /// </summary>
        /// <param name="unitID">The DASPA unit identifier.</param>
        /// <returns></returns>
        public List<string> GetCascadeDomains(int unitID)
        {
            // The domain list for all units is built once, on first use, and every later lookup
            // reads from that cached list.
            if (AvailableDomainsAllUnits == null)
            {
                GetAvailableDomainsAllUnits();
            }

            var cascadeDomains = new List<string>();
            foreach (var controllerLvl2 in AvailableDomainsAllUnits.Where(d => d.StartsWith(string.Format("Unit {0}/", unitID))))
            {
                // A three-part path such as "Unit 2/Reactor/TempCascade" yields "TempCascade".
                // Paths with two parts or more than three are skipped.
                var pieces = controllerLvl2.Split('/');

                // Format = Unit [xx]/Controller Name Level 2/Controller Name Level3
                if (pieces.Length == 3)
                {
                    var controllerName = pieces[2];
                    // Only the third path segment is tested, so a cascade that sits deeper in the
                    // tree is not listed.
                    if (controllerName.EndsWith("Cascade"))
                    {
                        cascadeDomains.Add(controllerName);
                    }
                }
            }

            return cascadeDomains;
        }

        /// <summary>
        /// Gets the client.
        /// </summary>
        public IClientBase Client { get; }

        /// <summary>
        /// Gets or sets the event handling.
        /// </summary>
        public IEventHandling EventHandling { get; set; }

        /// <summary>
        /// Gets or sets the history data handling.
        /// </summary>
        public IHistoryDataHandling HistoryDataHandling { get; set; }

        /// <summary>
        /// Gets the external io names.
        /// </summary>
        public Tuple<int, string, string>[] ExternalIONames
        {
            get
            {
                if (AvailableDomainsAllUnits == null)
                {
                    GetAvailableDomainsAllUnits();
                }

                // The I/O names are built once. Later calls return the cached array even if the
                // server namespace has changed since.
                if (availableExternalIONames == null)
                {
                    var ioTuples = new List<Tuple<int, string, string>>();

                    // build for each unit number
                    foreach (var unitID in Units)
                    {
                        // retrieve all domains for this ExternalIO
                        var externalIODomains = new List<string>();
                        // Each unit's ExternalIO folder is browsed live on the server instead of
                        // being taken from the cached domain list.
                        Client.BrowseDomains(string.Format("Unit {0}/ExternalIO", unitID), ref externalIODomains);

                        // create tuples for each domain
                        foreach (var domain in externalIODomains.OrderBy(e => e))
                        {
                            // The last character of the domain path is taken as the channel
                            // letter, so "…/ExternalIOB" gives "B".
                            var ext = domain.Substring(domain.Length - 1);

                            // retrieve all item ids/names within the domain
                            var externalItemIDs = new List<string>();
                            Client.BrowseItems(domain, ref externalItemIDs);

                            // get readable and writeable items
                            var readableItemID = string.Empty;
                            var writeableItemID = string.Empty;
                            foreach (var item in externalItemIDs)
                            {
                                // Min and Max limit items are skipped, so only the value items are
                                // classified as readable or writeable.
                                if (!(item.EndsWith("Min") || item.EndsWith("Max")))
                                {
                                    IVariable variable = Client.CreateVariable(item);
                                    if (variable.AccessRights == AccessRightsType.Readable)
                                    {
                                        // If a domain holds more than one readable item, the last
                                        // one browsed wins. The same applies to writeable items.
                                        readableItemID = item.Split('/').Last();
                                    }
                                    else if (variable.AccessRights == AccessRightsType.ReadWriteable)
                                    {
                                        writeableItemID = item.Split('/').Last();
                                    }
                                }
                            }

                            // Each channel always adds two tuples, the read item first and the
                            // write item second. A side with no matching item is stored as an
                            // empty string.
                            ioTuples.Add(new Tuple<int, string, string>(unitID, ext, readableItemID));
                            ioTuples.Add(new Tuple<int, string, string>(unitID, ext, writeableItemID));
                        }
                    }

                    availableExternalIONames = ioTuples.ToArray();
                }

                return availableExternalIONames;
            }
        }

        /// <summary>
        /// Gets the external names.
        /// </summary>
        public Tuple<int, string, string>[] ExternalNames
        {
            get
            {
                if (AvailableDomainsAllUnits == null)
                {
                    GetAvailableDomainsAllUnits();
                }

                if (availableExternalNames == null && availableExternalNames == null)
                {
                    var externalNames = new List<Tuple<int, string, string>>();

                    // build for each unit number
                    foreach (var unitID in Units)
                    {
                        // Channel letters run from A to Z, i = 0 giving "A" and i = 25 giving "Z".
                        // Letters that have no domain are skipped.
                        for (var i = 0; i < 26; i++)
                        {
                            var ext = ((char)(Convert.ToInt32('A') + i)).ToString(CultureInfo.InvariantCulture);

                            // some cascade controllers are missing external sections
                            var externalDomain = AvailableDomainsAllUnits.FirstOrDefault(d => d.StartsWith(string.Format("Unit {0}/", unitID)) && d.EndsWith("/External/External" + ext));
                            if (!string.IsNullOrEmpty(externalDomain))
                            {
                                // retrieve all item ids/names within the domain
                                var externalItemIDs = new List<string>();
                                Client.BrowseItems(externalDomain, ref externalItemIDs);
                                // The channel name is the last path segment of the first item in
                                // the domain, so the domain must contain at least one item.
                                var externalName = externalItemIDs.First().Split('/').Last();

                                externalNames.Add(new Tuple<int, string, string>(unitID, ext, externalName));
                            }
                        }
                    }

                    availableExternalNames = externalNames.ToArray();
                }

                return availableExternalNames;
            }
        }

        /// <summary>
        /// Gets the internal names.
        /// </summary>
        public Tuple<int, string, string>[] InternalNames
        {
            get
            {
                if (AvailableDomainsAllUnits == null)
                {
                    GetAvailableDomainsAllUnits();
                }

                // The internal names follow the same A–Z scan as the external names, using
                // "/Internal/Internal<letter>" domains.
                if (availableInternalNames == null)
                {
                    var internalNames = new List<Tuple<int, string, string>>();
                    foreach (var unitID in Units)
                    {
                        // some cascade controllers are missing internal sections
                        if (availableInternalNames == null)
                        {
                            for (var i = 0; i < 26; i++)
                            {
                                var items = new List<string>();
                                var ext = ((char)(Convert.ToInt32('A') + i)).ToString(CultureInfo.InvariantCulture);
                                var internalDomain = AvailableDomainsAllUnits.FirstOrDefault(d => d.StartsWith(string.Format("Unit {0}/", unitID)) && d.EndsWith("/Internal/Internal" + ext));
                                if (!string.IsNullOrEmpty(internalDomain))
                                {
                                    // The third argument is passed as true here, unlike the
                                    // External browse above.
                                    Client.BrowseItems(internalDomain, ref items, true);
                                    internalNames.Add(new Tuple<int, string, string>(unitID, ext, items.First().Split('/').Last()));
                                }
                            }
                        }
                    }

                    availableInternalNames = internalNames.ToArray();
                }

                return availableInternalNames;
            }
        }

        /// <summary>
        /// Gets the offline names.
        /// </summary>
        public Tuple<int, string, string>[] OfflineNames
        {
            get
            {
                if (AvailableDomainsAllUnits == null)
                {
                    GetAvailableDomainsAllUnits();
                }

                // The offline names follow the same A–Z scan, using "/Offline/Offline<letter>"
                // domains.
                if (availableOfflineNames == null)
                {
                    var offlineNames = new List<Tuple<int, string, string>>();
                    foreach (var unitID in Units)
                    {
                        for (int i = 0; i < 26; i++)
                        {
                            var items = new List<string>();
                            var ext = ((char)(Convert.ToInt32('A') + i)).ToString(CultureInfo.InvariantCulture);

                            // some cascade controllers are missing offline sections
                            var offlineDomain = AvailableDomainsAllUnits.FirstOrDefault(d => d.StartsWith(string.Format("Unit {0}/", unitID)) && d.EndsWith("/Offline/Offline" + ext));
                            if (!string.IsNullOrEmpty(offlineDomain))
                            {
                                Client.BrowseItems(offlineDomain, ref items, true);
                                offlineNames.Add(new Tuple<int, string, string>(unitID, ext, items.First().Split('/').Last()));
                            }
                        }
                    }

                    availableOfflineNames = offlineNames.ToArray();
                }

                return availableOfflineNames;
            }
        }

        /// <summary>
        /// Gets the mediums.
        /// </summary>
        public string[] Mediums
        {
            // This list is rebuilt on every call. Only the procedure domain list is cached.
            get
            {
                if (AvailableDomainsProcedure == null)
                {
                    GetAvailableDomainsProcedure();
                }

                var mediums = new List<string>();
                foreach (var domain in AvailableDomainsProcedure)
                {
                    // find the lowest medium
                    for (var i = 0; i < 16; i++)
                    {
                        var medium = string.Format("{0}/Medium{1}", ProcedurePath, (char)(Convert.ToInt32('A') + i));
                        if (domain.Equals(medium))
                        {
                            // Only the letter itself is returned, for example "C" for "…/MediumC".
                            mediums.Add(medium.Last().ToString(CultureInfo.InvariantCulture));
                            break;
                        }
                    }
                }

                return mediums.ToArray();
            }
        }

        /// <summary>
        /// Gets the multi medium to liquids.
        /// </summary>
        public IDictionary<string, IList<string>> MediumsToLiquids
        {
            // The result is rebuilt and the server is browsed again on every call. Each medium
            // maps to the flow names of whichever of Liquid1 to Liquid4 exist.
            get
            {
                var output = new Dictionary<string, IList<string>>();
                foreach (var medium in this.Mediums)
                {
                    output[medium] = new List<string>();
                    for (var i = 1; i <= 4; i++)
                    {
                        var flowsFolder = string.Format("{0}/Medium{1}/Flows/Liquid{2}", this.ProcedurePath, medium, i);
                        // AvailableDomainsProcedure has already been filled by the Mediums call
                        // above.
                        if (AvailableDomainsProcedure.Contains(flowsFolder))
                        {
                            var subItems = new List<string>();
                            Client.BrowseAll(flowsFolder, ref subItems);
                            if (subItems.Count > 0)
                            {
                                // ISO.MAIN/Procedure/Medium A/Flows/Liquid1/FLOW_MF_1
                                // > take the last subitem that identifies the flow itself
                                var firstSubItem = subItems.First();
                                // For ".../Liquid1/FLOW_MF_1" the index of the last '/' is found,
                                // and the text after it, "FLOW_MF_1", is kept. Only the first
                                // sub-item of each liquid folder is used.
                                var indexToTrim = firstSubItem.LastIndexOf("/", StringComparison.InvariantCulture);
                                output[medium].Add(firstSubItem.Substring(indexToTrim + 1));
                            }
                        }
                    }
                }

                return output;
            }
        }

        /// <summary>
        /// Gets the number of temperature ports.
        /// </summary>
        public int NumberOfTemperaturePorts
        {
            get
            {
                if (AvailableDomainsProcedure == null)
                {
                    GetAvailableDomainsProcedure();
                }

                // filter all domains that contain temperature controllers
                return AvailableDomainsProcedure.Count(domain => domain.Contains("/Temperatures/TP"));
            }
        }

        /// <summary>
        /// Gets or sets the procedure path.
        /// </summary>
        public string ProcedurePath { get; set; }

        /// <summary>
        /// Gets or sets the sensor category.
        /// </summary>
        public string SensorCategory { get; set; }

        /// <summary>
        /// Gets the index of the sensors.
        /// </summary>
        public int[] SensorsIndices
        {
            get
            {
                if (AvailableSensorsCategory == null)
                {
                    GetAvailableSensorsUnits();
                }

                // The indices are the unit IDs of the sensors found in SensorCategory. They line
                // up one-to-one with SensorTypes.
                return AvailableSensorsCategory.Select(tuple => tuple.Item1).ToArray();
            }
        }

        /// <summary>
        /// Gets the types of the sensors.
        /// </summary>
        public string[] SensorTypes
        {
            get
            {
                if (AvailableSensorsCategory == null)
                {
                    GetAvailableSensorsUnits();
                }

                // These entries are the sensor descriptions, taken from the same cached list in
                // the same order as SensorsIndices.
                return AvailableSensorsCategory.Select(tuple => tuple.Item2).ToArray();
            }
        }

        /// <summary>
        /// Gets or sets the units.
        /// </summary>
        public int[] Units { get; set; }

        /// <summary>
        /// Gets or sets the available controller from procedure.
        /// </summary>
        private List<string> AvailableControllersProcedure { get; set; }

        /// <summary>
        /// Gets or sets the available controller as Unit.
        /// </summary>
        private List<Tuple<int, string, string>> AvailableControllersUnit { get; set; }

        /// <summary>
        /// Gets or sets the available devices listed in Unit
        /// </summary>
        private List<Tuple<int, string>> AvailableDevicesUnit { get; set; }

        /// <summary>
        /// Gets or sets the available domains listed in procedure
        /// </summary>
        private List<string> AvailableDomainsProcedure { get; set; }

        /// <summary>
        /// Gets or sets the available domains.
        /// </summary>
        private List<string> AvailableDomainsAllUnits { get; set; }

        /// <summary>
        /// Gets or sets the available sensors from procedure.
        /// </summary>
        private List<string> AvailableSensorsProcedure { get; set; }

        /// <summary>
        /// Gets or sets the available sensors as Unit.
        /// </summary>
        private List<Tuple<int, string, string>> AvailableSensorsUnit { get; set; }

        /// <summary>
        /// Gets or sets the available sensors from the sensor category.
        /// </summary>
        private List<Tuple<int, string, string>> AvailableSensorsCategory { get; set; }

        /// <summary>
        /// The controller available from procedure.
        /// </summary>
        /// <param name="domainName">Name of the controller.</param>
        /// <returns></returns>
        public bool ControllerAvailableProcedure(string domainName)
        {
            // This fills the procedure controller and sensor caches on the first call only.
            ControllerSensorAvailableProcedure();
            return AvailableControllersProcedure.FirstOrDefault(t => t == domainName) != null;
        }

        /// <summary>
        /// The controller available in a unit.
        /// </summary>
        /// <param name="unitID">The _unit ID.</param>
        /// <param name="deviceName">Name of the controller.</param>
        /// <returns></returns>
        public bool ControllerAvailableUnit(int unitID, string deviceName)
        {
            if (AvailableControllersUnit == null)
            {
                GetAvailableControllersUnit();
            }

            // A match needs both the unit ID and the exact device name, and the comparison is
            // case-sensitive.
            return AvailableControllersUnit.FirstOrDefault(t => t.Item1 == unitID && t.Item2 == deviceName) != null;
        }

        public bool ControllerAvailableUnit(int[] unitIDs, string deviceName)
        {
            // update if not present yet
            if (AvailableControllersUnit == null)
            {
                GetAvailableControllersUnit();
            }

            // Returns true as soon as any listed unit has the controller. An empty array gives
            // false.
            foreach (var unitID in unitIDs)
            {
                // return immediatly if controller is available in one of the given units
                if (AvailableControllersUnit.FirstOrDefault(t => t.Item1 == unitID && t.Item2 == deviceName) != null)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// The device found in OPC subtree listed by controller.
        /// </summary>
        /// <param name="unitID">The _unit ID.</param>
        /// <param name="deviceName">Name of the device.</param>
        /// <returns></returns>
        public bool DeviceAvailableUnit(int unitID, string deviceName)
        {
            if (AvailableDevicesUnit == null)
            {
                GetAvailableDevicesUnit();
            }

            return AvailableDevicesUnit.FirstOrDefault(t => t.Item1 == unitID && t.Item2 == deviceName) != null;
        }

        public bool DeviceAvailableUnit(int[] unitIDs, string deviceName)
        {
            // update if not present yet
            if (AvailableDevicesUnit == null)
            {
                GetAvailableDevicesUnit();
            }

            // Returns true as soon as any listed unit has the device. An empty array gives false.
            foreach (var unitID in unitIDs)
            {
                // return immediatly if device is available in one of the given units
                if (AvailableDevicesUnit.FirstOrDefault(t => t.Item1 == unitID && t.Item2 == deviceName) != null)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// The controller type of a device in a unit.
        /// </summary>
        /// <param name="unitID">The _unit ID.</param>
        /// <param name="deviceName">Name of the controller.</param>
        /// <returns>Returns the controller type of a device in a given unit.</returns>
        public string DeviceControllerTypeUnit(int unitID, string deviceName)
        {
            if (AvailableControllersUnit == null)
            {
                GetAvailableControllersUnit();
            }

            // Returns null when the unit has no such controller. Returns an empty string when the
            // controller exists but has no properties.
            return AvailableControllersUnit.Where(t => t.Item1 == unitID && t.Item2 == deviceName).Select(t => t.Item3).FirstOrDefault();
        }

        /// <summary>
        /// Returns the name of the controller type if the controller is available at one of the given units, 'BPC' is returned if
        /// the controller is located at two different units with PSC/PBC configuration.
        /// </summary>
        /// <param name="unitIDs">The DASPA unit identifiers.</param>
        /// <param name="deviceName">Name of the device.</param>
        /// <returns>Returns the device type of a device in a given unit. This is the controller type for all controller devices, 'BPC' if either PBC or PSC is found.</returns>
        public string DeviceControllerTypeUnit(int[] unitIDs, string deviceName)
        {
            // update if not present yet
            if (AvailableControllersUnit == null)
            {
                GetAvailableControllersUnit();
            }

            var deviceTypes = new List<string>();
            // Collects the controller type from every listed unit that has this device. Units
            // without the device add nothing.
            foreach (var unitID in unitIDs)
            {
                var controller = AvailableControllersUnit.FirstOrDefault(t => t.Item1 == unitID && t.Item2 == deviceName);
                if (controller != null)
                {
                    deviceTypes.Add(controller.Item3);
                }
            }

            // all the same?
            if (deviceTypes.Distinct().Count() == 1)
            {
                return deviceTypes.First();
            }

            // some entries are PBC, some PSC?
            if (deviceTypes.Distinct().Count() == 2 && deviceTypes.First().StartsWith("BPC"))
            {
                return "BPC";
            }

            return null;
        }

        /// <summary>
        /// Returns the sensor type of a sensor in a given unit.
        /// </summary>
        /// <param name="unitID">The DASPA unit identifier.</param>
        /// <param name="deviceName">Name of the device.</param>
        /// <returns>Returns the device type of a device in a given unit.</returns>
        public string DeviceSensorTypeUnit(int unitID, string deviceName)
        {
            if (AvailableSensorsUnit == null)
            {
                // This uses the full sensor scan of every unit, not the SensorCategory scan that
                // SensorsIndices uses. The two scans fill separate caches.
                GetAvailableSensorsAllUnits();
            }

            return AvailableSensorsUnit.Where(t => t.Item1 == unitID && t.Item2 == deviceName).Select(t => t.Item3).FirstOrDefault();
        }

        public string DeviceSensorTypeUnit(int[] unitIDs, string deviceName)
        {
            // update if not present yet
            if (AvailableSensorsUnit == null)
            {
                GetAvailableSensorsAllUnits();
            }

            // Returns the type from the first listed unit that has the sensor, following the order
            // of the array.
            foreach (var unitID in unitIDs)
            {
                var controller = AvailableSensorsUnit.FirstOrDefault(t => t.Item1 == unitID && t.Item2 == deviceName);
                if (controller != null)
                {
                    return controller.Item3;
                }
            }

            return null;
        }

        /// <summary>
        /// Indicates if a sub-domain is available at a given unit.
        /// </summary>
        /// <param name="unitID">The DASPA unit identifier.</param>
        /// <param name="domainName">Name of the domain.</param>
        /// <param name="subDomainName">Name of the sub domain.</param>
        /// <returns></returns>
        public bool DeviceSubDomainAvailableUnit(int unitID, string domainName, string subDomainName)
        {
            // Matches the third path segment under "Unit <id>/<domainName>" exactly.
            return GetDeviceSubDomainsUnit(unitID, domainName).FirstOrDefault(t => t == subDomainName) != null;
        }

        public bool DeviceSubDomainAvailableUnit(int[] unitIDs, string domainName, string subDomainName)
        {
            foreach (var unitID in unitIDs)
            {
                if (GetDeviceSubDomainsUnit(unitID, domainName).FirstOrDefault(t => t == subDomainName) != null)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// The load history.
        /// </summary>
        /// <param name="variable">
        /// The variable.
        /// </param>
        /// <param name="timeStampStart">
        /// The time stamp start.
        /// </param>
        /// <param name="timeStampEnd">
        /// The time stamp end.
        /// </param>
        /// <param name="thinOut">
        /// The thin out.
        /// </param>
        public void LoadHistory(IVariable variable, DateTime? timeStampStart, DateTime? timeStampEnd, bool thinOut)
        {
            try
            {
                var timer = new Stopwatch();
                // The stopwatch is started only just before the track lookup, so the logged time
                // covers the retrieval but not this setup.
                Logger.Info(string.Format("Loading history data for '{0}' min '{1}' max '{2}' thinout '{3}'", variable.RelativeUrl, timeStampStart, timeStampEnd, thinOut));

                // extract the unit ID
                var match = Regex.Match(variable.RelativeUrl.Split('/').First(), @"Unit (\d*)");
                if (match.Groups.Count != 2)
                {
                    Logger.Info("No history data available for variable '" + variable.RelativeUrl + "'");
                    // Every path that finds no data calls SetHistory(null), so the variable's
                    // previous history never survives a failed load.
                    variable.SetHistory(null);
                    return;
                }

                var unitID = Convert.ToInt32(match.Groups[1].Value);

                // read the setup guid
                var setupGuid = this.SetupGuid(unitID);
                // Guid.Empty means the unit has no readable setup GUID, and no history can be
                // looked up without it.
                if (setupGuid != Guid.Empty)
                {
                    // read history data       
                    List<TimeValuePair> historyData = null;
                    try
                    {
                        timer.Start();
                        var trackGuid = HistoryDataHandling.GetTrackId(setupGuid, variable.RelativeUrl);
                        // An empty track GUID leaves historyData null, which is then reported as
                        // no data available.
                        if (trackGuid != Guid.Empty)
                        {
                            // A range is sent only when both bounds are present. If either bound
                            // is missing, the full history is requested.
                            if (!timeStampStart.HasValue || !timeStampEnd.HasValue)
                            {
                                historyData = HistoryDataHandling.HistoryData(trackGuid, thinOut, false, null, null);
                            }
                            else
                            {
                                historyData = HistoryDataHandling.HistoryData(
                                    trackGuid,
                                    thinOut,
                                    false,
                                    new DateTime?(timeStampStart.Value),
                                    new DateTime?(timeStampEnd.Value));
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure in the history service is logged and treated the same as
                        // having no data, instead of ending the whole load.
                        Logger.Error("Exception retrieving history data:" + ex.Message);
                    }

                    // break out if no data is available
                    if (historyData != null)
                    {
                        var timestamps = historyData.Select(d => d.TimeStamp).ToArray();
                        var values = historyData.Select(d => d.Value).ToArray();

                        if (variable.NeedsQuantityConversion)
                        {
                            // The stored values are in the default unit and are converted to the
                            // selected unit before being handed to the variable. Timestamps are
                            // not changed.
                            values = this.Client.QuantityManager.DefaultToSelected(variable.Quantity, values);
                        }

                        variable.SetHistory(new History() { Timestamps = timestamps, Values = values });
                        Logger.Info(string.Format("History retrieval finished for variable '{0}' [{1}] time:{2}", variable.RelativeUrl, values.Length, timer.ElapsedMilliseconds));
                    }
                    else
                    {
                        Logger.Info("No history data available for variable '" + variable.RelativeUrl + "'");
                        variable.SetHistory(null);
                    }
                }
                else
                {
                    Logger.Error("No history data available for variable '" + variable.RelativeUrl + "'");
                    variable.SetHistory(null);
                }
            }
            catch (Exception ex)
            {
                Logger.Error("Exception retrieving history data:" + ex.Message);
                variable.SetHistory(null);
            }
        }

        /// <summary>
        /// The sensor available from procedure.
        /// </summary>
        /// <param name="domainName">The domain Name.</param>
        /// <returns></returns>
        public bool SensorAvailableProcedure(string domainName)
        {
            ControllerSensorAvailableProcedure();
            return AvailableSensorsProcedure.FirstOrDefault(t => t == domainName) != null;
        }

        /// <summary>
        /// The sensor available in a unit.
        /// </summary>
        /// <param name="unitID">The _unit ID.</param>
        /// <param name="sensorName">Name of the sensor.</param>
        /// <returns></returns>
        public bool SensorAvailableUnit(int unitID, string sensorName)
        {
            if (AvailableSensorsUnit == null)
            {
                GetAvailableSensorsAllUnits();
            }

            return AvailableSensorsUnit.FirstOrDefault(t => t.Item1 == unitID && t.Item2 == sensorName) != null;
        }

        public bool SensorAvailableUnit(int[] unitIDs, string sensorName)
        {
            if (AvailableSensorsUnit == null)
            {
                GetAvailableSensorsAllUnits();
            }

            foreach (var unitID in unitIDs)
            {
                if (AvailableSensorsUnit.FirstOrDefault(t => t.Item1 == unitID && t.Item2 == sensorName) != null)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// The controller sensor available procedure.
        /// </summary>
        private void ControllerSensorAvailableProcedure()
        {
            // read controllers and sensors only once during client lifetime
            if (AvailableControllersProcedure == null || AvailableSensorsProcedure == null)
            {
                AvailableControllersProcedure = new List<string>();
                AvailableSensorsProcedure = new List<string>();

                if (AvailableDomainsProcedure == null)
                {
                    GetAvailableDomainsProcedure();
                }

                // Every procedure domain is checked against every unit. A name is added once, no
                // matter how many units contain it.
                foreach (var unitId in this.Units)
                {
                    if (AvailableDomainsProcedure != null)
                    {
                        foreach (var controllerOrSensorLvl2 in AvailableDomainsProcedure.Where(domain1 => domain1.StartsWith(ProcedurePath + "/")))
                        {
                            var pieces = controllerOrSensorLvl2.Split('/');
                            // For "<ProcedurePath>/X/…" the third segment is the device name when
                            // ProcedurePath is a single segment. A deeper ProcedurePath shifts
                            // which segment is taken.
                            if (pieces.Length > 2)
                            {
                                var controllerOrSensor = pieces[2];

                                // get subdomains to determine if this is a sensor or a controller
                                var subDomains = new List<string>();
                                // The same device name is browsed under each unit. A "/Controller"
                                // sub-domain makes it a controller and a "/Sensor" sub-domain
                                // makes it a sensor, and one name can be both.
                                this.Client.BrowseDomains(string.Format("Unit {0}/{1}", unitId, controllerOrSensor), ref subDomains, true);
                                foreach (var sub in subDomains)
                                {
                                    if (sub.EndsWith("/Controller") && !AvailableControllersProcedure.Contains(controllerOrSensor))
                                    {
                                        AvailableControllersProcedure.Add(controllerOrSensor);
                                    }

                                    if (sub.EndsWith("/Sensor") && !AvailableSensorsProcedure.Contains(controllerOrSensor))
                                    {
                                        AvailableSensorsProcedure.Add(controllerOrSensor);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Refreshes the available controllers in all units.
        /// </summary>
        private void GetAvailableControllersUnit()
        {
            if (AvailableDomainsAllUnits == null)
            {
                GetAvailableDomainsAllUnits();
            }

            var timer = new Stopwatch();
            timer.Restart();

            // get all devices that have a 'Controller' sub domain
            AvailableControllersUnit = new List<Tuple<int, string, string>>();
            foreach (var deviceL2 in AvailableDomainsAllUnits)
            {
                var pieces = deviceL2.Split('/');
                // Only two-part paths such as "Unit 1/Pump" are device domains.
                if (pieces.Length == 2)
                {
                    // get the unitID
                    var device = pieces[1];
                    // If the unit number cannot be parsed, it stays 0.
                    var unitID = 0;
                    var match = new Regex(@"Unit (\d*)").Match(deviceL2);
                    if (match.Groups.Count == 2)
                    {
                        unitID = Convert.ToInt32(match.Groups[1].Value);
                    }

                    // is controller available?
                    var controllerDomain = deviceL2 + "/Controller";

                    // build the controller name
                    var controllerType = string.Empty;

                    // is controller exists as a domain?
                    if (AvailableDomainsAllUnits.Any(b => b.Contains(controllerDomain)))
                    {
                        List<PropertyData> controllerProperties;
                        Client.GetProperties(controllerDomain, out controllerProperties, PropertyValues.Static);
                        if (controllerProperties != null && controllerProperties.Count > 0)
                        {
                            // The controller type is the value of the Description property.
                            controllerType = controllerProperties.FirstOrDefault(p => p.ID == PropertyID.Description).Value.ToString();
                        }

                        // A controller is listed even when its properties are empty, and its type
                        // is then an empty string.
                        AvailableControllersUnit.Add(new Tuple<int, string, string>(unitID, device, controllerType));
                    }
                }
            }

            timer.Stop();
        }

        /// <summary>
        /// Refreshes the available devices in all units.
        /// </summary>
        private void GetAvailableDevicesUnit()
        {
            if (AvailableDomainsAllUnits == null)
            {
                GetAvailableDomainsAllUnits();
            }

            var timer = new Stopwatch();
            timer.Restart();

            // get all devices in all units
            AvailableDevicesUnit = new List<Tuple<int, string>>();
            foreach (var deviceL2 in AvailableDomainsAllUnits)
            {
                var pieces = deviceL2.Split('/');
                if (pieces.Length == 2)
                {
                    // get the unitID
                    var unitID = 0;
                    var device = pieces[1];
                    var match = new Regex(@"Unit (\d*)").Match(deviceL2);
                    if (match.Groups.Count == 2)
                    {
                        unitID = Convert.ToInt32(match.Groups[1].Value);
                    }

                    // Every two-part domain is recorded as a device, whether or not it has a
                    // controller or a sensor.
                    AvailableDevicesUnit.Add(new Tuple<int, string>(unitID, device));
                }
            }

            timer.Stop();
        }

        /// <summary>
        /// Refreshes the available domains in procedure.
        /// </summary>
        private void GetAvailableDomainsProcedure()
        {
            AvailableDomainsProcedure = new List<string>();
            var timer = new Stopwatch();

            timer.Restart();
            // The cached list is passed as the starting value so the browse results go into it.
            // The list is already non-null before browsing, so a failed browse leaves an empty
            // cache rather than triggering another browse.
            List<string> domains = AvailableDomainsProcedure;
            this.Client.BrowseDomains(ProcedurePath, ref domains, true);
            timer.Stop();
        }

        /// <summary>
        /// Refreshes the available domains.
        /// </summary>
        private void GetAvailableDomainsAllUnits()
        {
            AvailableDomainsAllUnits = new List<string>();
            var timer = new Stopwatch();

            timer.Restart();
            List<string> domains = AvailableDomainsAllUnits;
            // The domains of all units accumulate in one list, and each path starts with "Unit
            // <id>".
            foreach (var unit in this.Units)
            {
                this.Client.BrowseDomains(string.Format("Unit {0}", unit), ref domains, true);
            }

            timer.Stop();
        }

        /// <summary>
        /// The get available sensors all units.
        /// </summary>
        private void GetAvailableSensorsAllUnits()
        {
            if (AvailableDomainsAllUnits == null)
            {
                GetAvailableDomainsAllUnits();
            }

            var timer = new Stopwatch();

            timer.Restart();

            // get all sensors in all units
            AvailableSensorsUnit = new List<Tuple<int, string, string>>();
            foreach (var deviceL2 in AvailableDomainsAllUnits)
            {
                var pieces = deviceL2.Split('/');
                if (pieces.Length == 2)
                {
                    // get the unitID
                    var device = pieces[1];
                    var unitID = 0;
                    var match = new Regex(@"Unit (\d*)").Match(deviceL2);
                    if (match.Groups.Count == 2)
                    {
                        unitID = Convert.ToInt32(match.Groups[1].Value);
                    }

                    // is sensor available?
                    var sensorDomain = deviceL2 + "/Sensor";

                    // build the sensor name
                    var sensorType = string.Empty;

                    // is sensor exists as a domain?
                    if (AvailableDomainsAllUnits.Any(b => b.Contains(sensorDomain)))
                    {
                        List<PropertyData> sensorProperties;
                        Client.GetProperties(sensorDomain, out sensorProperties, PropertyValues.Static);
                        if (sensorProperties != null && sensorProperties.Count > 0)
                        {
                            sensorType = sensorProperties.FirstOrDefault(p => p.ID == PropertyID.Description).Value.ToString();
                        }

                        // Sensors are recorded as (unit, device, Description value), the same
                        // shape as controllers.
                        AvailableSensorsUnit.Add(new Tuple<int, string, string>(unitID, device, sensorType));
                    }
                }
            }

            timer.Stop();
        }

        /// <summary>
        /// The get available sensors units.
        /// </summary>
        private void GetAvailableSensorsUnits()
        {
            if (AvailableDomainsAllUnits == null)
            {
                GetAvailableDomainsAllUnits();
            }

            var timer = new Stopwatch();

            timer.Restart();

            // get all sensors from selected category
            AvailableSensorsCategory = new List<Tuple<int, string, string>>();
            // This fills AvailableSensorsCategory, kept apart from the cache the all-units scan
            // fills, with entries from SensorCategory only.
            foreach (var unitID in this.Units)
            {
                var unit = unitID;
                // The prefix "Unit <id>/<SensorCategory>/Sensor" also matches deeper paths under
                // that sensor domain. Each match adds one entry.
                foreach (var domain in AvailableDomainsAllUnits.Where(domain => domain.StartsWith(string.Format("Unit {0}/{1}/Sensor", unit, SensorCategory))))
                {
                    List<PropertyData> sensorProperties;
                    Client.GetProperties(domain, out sensorProperties, PropertyValues.Static);
                    if (sensorProperties != null && sensorProperties.Count > 0)
                    {
                        var description = sensorProperties.FirstOrDefault(p => p.ID == PropertyID.Description).Value.ToString();
                        // Item2 holds the sensor description and Item3 is always "u" in this scan.
                        AvailableSensorsCategory.Add(new Tuple<int, string, string>(unit, description, "u"));
                    }
                }
            }

            timer.Stop();
        }

        /// <summary>
        /// Indicated if a sub-domain device is valid for the given domain indicated by a unit ID.
        /// </summary>
        /// <param name="unitID">The unit ID.</param>
        /// <param name="domainName">Name of the domain.</param>
        /// <returns>Returns the sub domains in a givin unit and displaying the given device domain.</returns>
        private IEnumerable<string> GetDeviceSubDomainsUnit(int unitID, string domainName)
        {
            var domains = new List<string>();
            if (AvailableDomainsAllUnits == null)
            {
                GetAvailableDomainsAllUnits();
            }

            // availableDomainsAllUnits format = Unit [xx]/Controller Name Level 2/Controller Name Level3
            domains.AddRange(
                AvailableDomainsAllUnits.Select(
                    domain => domain.Split('/')).Where(
                            a => a.Length == 3 && a[0] == string.Format("Unit {0}", unitID) && a[1] == domainName).Select(a => a[2]));

            return domains;
        }

        /// <summary>
        /// Retrieves the GUID from the setup information.
        /// (driver.Unit [x]\Guid)
        /// </summary>
        /// <param name="unitID">The _unit ID.</param>
        /// <returns>The <see cref="Guid"/>.</returns>
        private Guid SetupGuid(int unitID)
        {
            Guid value;

            // A GUID that was found is cached per unit and reused without reading it again.
            if (this.setupIdentifiers.TryGetValue(unitID, out value))
            {
                return value;
            }

            ItemData data;
            this.Client.Read(string.Format("Unit {0}/Guid", unitID), out data);
            var guidString = data.Value?.ToString();
            // An empty or missing value returns Guid.Empty and is not cached, so the next call
            // reads it again.
            if (string.IsNullOrEmpty(guidString))
            {
                return Guid.Empty;
            }

            // A value that is not a valid GUID throws a FormatException here, and LoadHistory's
            // outer catch handles it.
            value = new Guid(guidString);
            this.setupIdentifiers.TryAdd(unitID, value);

            return value;
        }
    }
}
