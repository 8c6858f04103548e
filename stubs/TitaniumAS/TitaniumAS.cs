// Stand-in for the TitaniumAS OPC DA client (a COM client, not to be had here) and the OPC DA server
// it talks to: the members EvreRen.OPC.Client's ClientDABase calls, over the simulated plant (stubs/Plant) served
// in-process. A server url is opcda://localhost/<ProgID> (or 127.0.0.1); item ids are the plant's,
// "BF_1.Temp.PV". Groups sample their active items each update period and report changed values.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading;
using SimulatedPlant;
using TCPModbus;
using TitaniumAS.Opc.Client.Common;

namespace TitaniumAS.Opc.Client.Common
{
    public struct HRESULT
    {
        public const int S_OK = 0;
        public const int E_FAIL = unchecked((int)0x80004005);
        public const int E_UNKNOWNITEMID = unchecked((int)0xC0040007);
        public const int E_BADRIGHTS = unchecked((int)0xC0040006);
        public const int E_INVALID_PID = unchecked((int)0xC0040203);

        public HRESULT(int value) { Value = value; }
        public int Value { get; }
        public bool Failed => Value < 0;
        public bool Succeeded => Value >= 0;
        public override string ToString() => $"0x{Value:X8}";
    }
}

namespace TitaniumAS.Opc.Client.Da
{
    /// <summary>OPC DA quality codes.</summary>
    public enum OpcDaQualityStatus : short
    {
        Bad = 0, BadConfigurationError = 4, BadNotConnected = 8, BadDeviceFailure = 12, BadSensorFailure = 16, BadLastKnownValue = 20,
        BadCommFailure = 24, BadOutOfService = 28, BadWaitingForInitialData = 32, Uncertain = 64, UncertainLastUsableValue = 68,
        UncertainSensorNotAccurate = 80, UncertainEUExceeded = 84, UncertainSubNormal = 88, Good = 192, GoodLocalOverride = 216
    }

    public enum OpcDaServerState { Running = 1, Failed, NoConfig, Suspended, Test, CommFault }

    public struct OpcDaQuality
    {
        public OpcDaQuality(OpcDaQualityStatus status) { Status = status; }
        public OpcDaQualityStatus Status { get; }
    }

    public class OpcDaVQT
    {
        public object Value { get; set; }
        public DateTimeOffset Timestamp { get; set; }
        public OpcDaQuality Quality { get; set; }
    }

    public class OpcDaVQTE : OpcDaVQT
    {
        public HRESULT Error { get; set; }
    }

    public class OpcDaServerStatus
    {
        public string VendorInfo { get; set; }
        public Version Version { get; set; }
        public OpcDaServerState ServerState { get; set; }
        public DateTimeOffset StartTime { get; set; }
        public DateTimeOffset CurrentTime { get; set; }
    }

    public class OpcDaItemDefinition
    {
        public string ItemId { get; set; }
        public bool IsActive { get; set; }
    }

    public class OpcDaItem
    {
        internal OpcDaItem(OpcDaItemDefinition definition) { ItemId = definition.ItemId; IsActive = definition.IsActive; }
        public string ItemId { get; }
        public bool IsActive { get; set; }
        internal OpcDaVQTE LastReported { get; set; }
    }

    public class OpcDaItemResult
    {
        public HRESULT Error { get; set; }
    }

    public class OpcDaItemValue : OpcDaVQTE
    {
        public OpcDaItem Item { get; set; }
    }

    public class OpcDaItemValuesChangedEventArgs : EventArgs
    {
        public OpcDaItemValuesChangedEventArgs(OpcDaItemValue[] values) { Values = values; }
        public OpcDaItemValue[] Values { get; }
    }

    /// <summary>The connection to a DA server of this machine: the simulated plant, whatever its ProgID.</summary>
    public class OpcDaServer : IDisposable
    {
        private readonly List<OpcDaGroup> groups = new List<OpcDaGroup>();
        private DateTimeOffset startTime;

        public OpcDaServer(Uri uri) { Uri = uri; }

        public Uri Uri { get; }
        public string ClientName { get; set; }
        public bool IsConnected { get; private set; }

        public void Connect()
        {
            var host = Uri.Host;
            // Only opcda URLs naming this machine and a non-empty ProgID path connect, and nothing
            // is reached over DCOM; the real TitaniumAS client can also connect to OPC DA servers
            // on remote hosts.
            if (Uri.Scheme != "opcda" || !(host == "localhost" || host == "127.0.0.1" || host == ".") || Uri.AbsolutePath.Trim('/').Length == 0)
                throw new InvalidOperationException($"Cannot connect to the OPC DA server '{Uri}': no such server on this machine.");
            IsConnected = true;
            startTime = DateTimeOffset.Now;
        }

        public void Disconnect()
        {
            foreach (var group in groups.ToList())
                RemoveGroup(group);
            IsConnected = false;
        }

        public void Dispose() => Disconnect();

        public OpcDaServerStatus GetStatus()
        {
            CheckConnected();
            return new OpcDaServerStatus { VendorInfo = "Simulated plant (OPC DA stand-in)", Version = new Version(1, 0), ServerState = OpcDaServerState.Running, StartTime = startTime, CurrentTime = DateTimeOffset.Now };
        }

        public OpcDaGroup AddGroup(string name)
        {
            CheckConnected();
            var group = new OpcDaGroup(name);
            groups.Add(group);
            return group;
        }

        public void RemoveGroup(OpcDaGroup group)
        {
            group.Dispose();
            groups.Remove(group);
        }

        /// <summary>Reads items from the device; maxAge is not used, every read is fresh.</summary>
        public OpcDaVQTE[] Read(IList<string> itemIds, IList<TimeSpan> maxAge)
        {
            CheckConnected();
            return itemIds.Select(ReadItem).ToArray();
        }

        public HRESULT[] WriteVQT(IList<string> itemIds, IList<OpcDaVQT> values)
        {
            CheckConnected();
            return itemIds.Select((id, i) => WriteItem(id, values[i].Value)).ToArray();
        }

        internal static OpcDaVQTE ReadItem(string itemId)
        {
            clsNBSOPCItem item = Plant.Find(itemId);
            if (item == null)
                return new OpcDaVQTE { Quality = new OpcDaQuality(OpcDaQualityStatus.BadConfigurationError), Error = new HRESULT(HRESULT.E_UNKNOWNITEMID) };
            return new OpcDaVQTE { Value = item.ItemValue, Timestamp = item.TimeStamp, Quality = new OpcDaQuality((OpcDaQualityStatus)(short)item.Quality) };
        }

        internal static HRESULT WriteItem(string itemId, object value)
        {
            if (Plant.Find(itemId) == null)
                return new HRESULT(HRESULT.E_UNKNOWNITEMID);
            return new HRESULT(Plant.Write(itemId, value) ? HRESULT.S_OK : HRESULT.E_BADRIGHTS);
        }

        private void CheckConnected()
        {
            if (!IsConnected)
                throw new InvalidOperationException("The OPC DA server is not connected.");
        }
    }

    public class OpcDaGroup : IDisposable
    {
        private readonly List<OpcDaItem> items = new List<OpcDaItem>();
        private readonly Timer timer;
        private TimeSpan updateRate = TimeSpan.FromSeconds(1);

        internal OpcDaGroup(string name)
        {
            Name = name;
            timer = new Timer(_ => Sample(), null, updateRate, updateRate);
        }

        public event EventHandler<OpcDaItemValuesChangedEventArgs> ValuesChanged;

        public string Name { get; }
        public bool IsActive { get; set; }
        /// <summary>
        /// Only stored: Sample reports every change of value or quality, so a deadband set here
        /// filters nothing, whereas a real OPC DA server applies a group's percent deadband to
        /// analog items.
        /// </summary>
        public float PercentDeadband { get; set; }
        public int ClientHandle { get; set; }
        /// <summary>
        /// KeepAlive, like ClientHandle, is only stored: no keep-alive callbacks are raised when
        /// nothing changes, unlike an OPC DA 3.0 server with a keep-alive rate.
        /// </summary>
        public TimeSpan KeepAlive { get; set; }

        public TimeSpan UpdateRate
        {
            get => updateRate;
            // The rate is taken exactly as given and restarts the sampling timer; no server
            // revises it.
            set { updateRate = value; timer.Change(value, value); }
        }

        public ReadOnlyCollection<OpcDaItem> Items
        {
            get { lock (items) return items.ToList().AsReadOnly(); }
        }

        public OpcDaItemResult[] AddItems(IEnumerable<OpcDaItemDefinition> definitions)
        {
            var results = new List<OpcDaItemResult>();
            lock (items)
                foreach (var definition in definitions)
                {
                    bool known = Plant.Find(definition.ItemId) != null;
                    if (known)
                        items.Add(new OpcDaItem(definition));
                    results.Add(new OpcDaItemResult { Error = new HRESULT(known ? HRESULT.S_OK : HRESULT.E_UNKNOWNITEMID) });
                }

            return results.ToArray();
        }

        public void RemoveItems(IEnumerable<OpcDaItem> toRemove)
        {
            lock (items)
                foreach (var item in toRemove.ToList())
                    items.Remove(item);
        }

        public HRESULT[] Write(IList<OpcDaItem> groupItems, IList<object> values) =>
            groupItems.Select((item, i) => OpcDaServer.WriteItem(item.ItemId, values[i])).ToArray();

        public void Dispose() => timer.Dispose();

        private void Sample()
        {
            if (!IsActive)
                return;
            var changed = new List<OpcDaItemValue>();
            lock (items)
                foreach (var item in items.Where(i => i.IsActive))
                {
                    var value = OpcDaServer.ReadItem(item.ItemId);
                    var last = item.LastReported;
                    if (last != null && Equals(last.Value, value.Value) && last.Quality.Status == value.Quality.Status)
                        continue;
                    item.LastReported = value;
                    changed.Add(new OpcDaItemValue { Item = item, Value = value.Value, Timestamp = value.Timestamp, Quality = value.Quality, Error = value.Error });
                }

            if (changed.Count > 0)
                ValuesChanged?.Invoke(this, new OpcDaItemValuesChangedEventArgs(changed.ToArray()));
        }
    }
}

namespace TitaniumAS.Opc.Client.Da.Browsing
{
    public class OpcDaBrowseElement
    {
        public string Name { get; set; }
        public string ItemId { get; set; }
        public bool IsItem { get; set; }
        public bool HasChildren { get; set; }
    }

    public class OpcDaPropertiesQuery
    {
        public OpcDaPropertiesQuery(bool returnValues, params int[] propertyIds)
        {
            ReturnValues = returnValues;
            PropertyIds = propertyIds;
        }

        public bool ReturnValues { get; }
        public int[] PropertyIds { get; }
    }

    public class OpcDaItemProperty
    {
        public int PropertyId { get; set; }
        public object Value { get; set; }
        public HRESULT ErrorId { get; set; }
    }

    public class OpcDaItemProperties
    {
        public OpcDaItemProperty[] Properties { get; set; }
    }

    /// <summary>Browses the plant: units, then each unit's loops and items, then each loop's items.</summary>
    public class OpcDaBrowserAuto
    {
        private readonly OpcDaServer server;

        public OpcDaBrowserAuto(OpcDaServer server) { this.server = server; }

        public OpcDaBrowseElement[] GetElements(string parentItemId) =>
            Plant.Children(parentItemId ?? "").Select(id => new OpcDaBrowseElement
            {
                Name = id.Substring(id.LastIndexOf('.') + 1),
                ItemId = id,
                IsItem = !Plant.IsFolder(id),
                HasChildren = Plant.IsFolder(id)
            }).ToArray();

        /// <summary>
        ///     The OPC DA item properties the plant has: 2 value, 3 quality, 4 timestamp,
        ///     5 access rights, 100 engineering units (a loop's PV and SP, from its Units item), 101 description.
        /// </summary>
        public OpcDaItemProperties[] GetProperties(IList<string> itemIds, OpcDaPropertiesQuery query) =>
            itemIds.Select(id => new OpcDaItemProperties { Properties = query.PropertyIds.Select(pid => Property(id, pid, query.ReturnValues)).ToArray() }).ToArray();

        private static OpcDaItemProperty Property(string itemId, int propertyId, bool returnValue)
        {
            clsNBSOPCItem item = Plant.Find(itemId);
            object value = null;
            switch (item == null ? 0 : propertyId)
            {
                case 2: value = item.ItemValue; break;
                case 3: value = (short)item.Quality; break;
                case 4: value = item.TimeStamp; break;
                case 5: value = item.Writeable ? 3 : 1; break;
                case 100:
                    if (itemId.EndsWith(".PV") || itemId.EndsWith(".SP"))
                        value = Convert.ToString(Plant.Find(itemId.Substring(0, itemId.Length - 3) + ".Units")?.ItemValue);
                    if (string.IsNullOrEmpty((string)value))
                        value = null;
                    break;
                case 101: value = itemId; break;
            }

            var error = new HRESULT(value == null ? (item == null ? HRESULT.E_UNKNOWNITEMID : HRESULT.E_INVALID_PID) : HRESULT.S_OK);
            return new OpcDaItemProperty { PropertyId = propertyId, Value = returnValue ? value : null, ErrorId = error };
        }
    }
}
