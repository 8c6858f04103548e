/*
 * Wraps one OPC UA server variable addressed by a relative path and caches its value, quality,
 * timestamp, limits, unit and trend history, while all reads and writes go through the IClientBase
 * it was built with. GetProperties pulls a property list through the client and assigns each known
 * property. It derives a quantity name, symbol and outer limits from the engineering-unit text.
 * For double values that have a quantity and no no-conversion flag, it then moves the unit,
 * decimals and limits to the unit selected in the client's QuantityManager. ReadValue refreshes
 * quality, timestamp and value from one read, WriteValue sends a raw value, and SetHistory stores
 * trend data under a lock. Every assignment to Value raises ValueChanged.
 */
using EvreRen.OPC.Client.Interfaces;
using NLog;
using Opc.Ua;
using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace EvreRen.OPC.Client.UA
{
    public class VariableUA : IVariable
    {
        /// <summary>
        /// Used only to log unknown property IDs and engineering-unit changes.
        /// </summary>
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Performs every read, write and property request and supplies the QuantityManager used
        /// for unit conversion; it is fixed at construction.
        /// </summary>
        private readonly IClientBase client;
        //lock for updating the history of a variable
        //should prevent parallel thread update calls
        private readonly object setHistoryLock = new object();
        /// <summary>
        /// Raw value as received or written, never converted; DataType and the Value getter both
        /// read it.
        /// </summary>
        private object value;

        /// <summary>
        /// NodeID is built only when the client is a ClientUABase, from its CreateNodeName for the
        /// path; with any other client it stays null. History starts as an empty History with null
        /// arrays, so it is not null before SetHistory runs.
        /// </summary>
        public VariableUA(IClientBase client, string name)
        {
            this.RelativeUrl = name;
            if (client is ClientUABase)
            {
                ClientUABase clientuabase = client as ClientUABase;
                NodeID = new NodeId(clientuabase.CreateNodeName(name));
            }
            this.client = client;
            History = new History();
        }

        public event ValueChangedEventHandler ValueChanged;
        public AccessRightsType AccessRights { get; private set; }
        /// <summary>
        /// Computed from the stored raw value on each call, so it is typeof(void) while the value
        /// is null and changes when a value of another type arrives.
        /// </summary>
        public Type DataType => value?.GetType() ?? typeof(void);
        public string Description { get; private set; }
        public string[] EnumerationStrings { get; private set; }
        public string EU { get; private set; }
        public int FractionalDigits { get; private set; }
        // History is used for trending purpose data
        public History History { get; private set; }
        public bool HistoryLoaded { get; set; }
        public string RelativeUrl { get; }
        public NodeId NodeID { get; }
        public bool Logging { get; private set; }
        public bool NoQuantityConversion { get; private set; }
        // max switching limit
        public double Max { get; private set; }
        // maximum max switching limit
        public double MaxMax { get; private set; }
        // min switching limit
        public double Min { get; private set; }
        // minimum min switching limit
        public double MinMin { get; private set; }
        public bool Overview { get; private set; }
        public bool QualityGood { get; set; }
        // value quality GOOD, BAD, UNCERTAIN
        public QualityType Quality { get; set; }
        // e.g. C or %
        public string QuantitySymbol { get; private set; }
        // description of the quantity e.g. Temperature or OxygenSaturation
        public string Quantity { get; private set; }
        public bool NeedsQuantityConversion { get; set; }
        public float ScanRate { get; private set; }
        /// <summary>
        /// Read through the client on each call rather than copied, so it always reflects the
        /// client's current URL.
        /// </summary>
        public string ServerUrl => this.client.ServerUrl;
        // the time of the last value change
        public DateTime Timestamp { get; set; }
        // value of the variable, converted to the selected unit when needed; written without any conversion
        public object Value
        {
            // The raw value is converted only when NeedsQuantityConversion is set, which
            // GetProperties does for double values only; a non-double or null value arriving
            // later is returned unconverted.
            get => NeedsQuantityConversion && value is double doubleValue
                ? client.QuantityManager.DefaultToSelected(Quantity, doubleValue)
                : value; // we want to short circuit this as it happens a lot
            set
            {
                this.value = value;
                // Raised on every assignment, including one that repeats the same value and the
                // raw assignment made inside GetProperties.
                OnValueChanged();
            }
        }

        /// <summary>
        /// The reverse of the getter's conversion: it turns a value in the selected unit back into
        /// the quantity's default unit. It calls the manager whether or not NeedsQuantityConversion
        /// is set.
        /// </summary>
        public double QuantityDefaultFromSelected(double selectedValue) => client.QuantityManager.DefaultFromSelected(Quantity, selectedValue);

        /// <summary>
        /// Returns false, changing nothing, when the client call fails or yields an empty list.
        /// Otherwise it applies the entries in list order, so a later entry with the same ID
        /// overwrites an earlier one. It then runs the unit conversion below and returns true.
        /// Properties absent from the list keep their previous values.
        /// </summary>
        public bool GetProperties(PropertyValues kind, bool suppressError = false)
        {
            if (client.GetProperties(RelativeUrl, out var list, kind, suppressError)
                  && list.Count > 0)
            {
                foreach (PropertyData propertyData in list)
                {
                    switch (propertyData.ID)
                    {
                        // The raw value goes through the setter, so ValueChanged fires during the
                        // load. DataType is therefore already known for the conversion check after
                        // the loop.
                        case PropertyID.Value:
                            //we want to set the raw value, no conversion
                            Value = propertyData.Value;
                            break;
                        case PropertyID.Quality:
                            if (propertyData.Value != null)
                            {
                                // The unboxing cast needs the value boxed as exactly uint; any
                                // other boxed type throws InvalidCastException and ends the whole
                                // call.
                                uint statusCodeBits = (uint)propertyData.Value;
                                Quality = VariableUA.StatusCodeBitsToQualityType(statusCodeBits);
                                // QualityGood is derived from Quality so the two agree; ReadValue
                                // sets the same pair the same way.
                                QualityGood = Quality == QualityType.good;
                            }
                            break;
                        case PropertyID.Timestamp:
                            if (propertyData.Value != null)
                            {
                                // The entry must hold a boxed DateTime for this cast to succeed.
                                Timestamp = (DateTime)propertyData.Value;
                            }
                            break;
                        case PropertyID.AccessRights:
                            if (propertyData.Value != null)
                            {
                                // Maps the OPC-UA access level bits to the corresponding access rights.
                                switch ((byte)propertyData.Value & 3) {
                                    // Only the two low bits are matched; other bits, such as the
                                    // history bits, are ignored.
                                    case 0: // neither readable nor writeable
                                        AccessRights = AccessRightsType.Unknown;
                                        break;
                                    case 1: // readable only
                                        AccessRights = AccessRightsType.Readable;
                                        break;
                                    case 2: // writeable only
                                        AccessRights = AccessRightsType.Writeable;
                                        break;
                                    case 3: // readable and writeable
                                        AccessRights = AccessRightsType.ReadWriteable;
                                        break;
                                    default:
                                        AccessRights = AccessRightsType.Unknown;
                                        break;
                                }
                            }
                            break;
                        case PropertyID.EuInfo:
                            if (propertyData.Value != null)
                            {
                                // Cast directly, so the entry must hold a string array; it is
                                // stored as given, not copied.
                                EnumerationStrings = (string[])propertyData.Value;
                            }
                            break;
                        case PropertyID.Quantity:
                            if (propertyData.Value != null)
                            {
                                // A Quantity set here is replaced if an EngineeringUnits entry
                                // later in the list maps to a unit that assigns its own Quantity.
                                Quantity = (string)propertyData.Value;
                            }
                            break;
                        case PropertyID.EngineeringUnits:
                            if (propertyData.Value != null)
                            {
                                // The switch below compares the unit text exactly and
                                // case-sensitively, so unlisted text falls to the default case,
                                // which only widens the limits and leaves the symbol and quantity
                                // as they were. MinMin and MaxMax are outer limits in the
                                // quantity's default unit, converted after the loop.
                                EU = propertyData.Value.ToString();
                                //We always recalculate based on industry standard measurements even if
                                //we have a custom UoM assigned to the variable
                                switch (EU)
                                {
                                    case "°C":
                                        QuantitySymbol = "T";
                                        Quantity = "Temperature";
                                        MinMin = -10;
                                        MaxMax = 200;
                                        break;

                                    case "DO":
                                    case "%DO":
                                        QuantitySymbol = "DO";
                                        Quantity = "OxygenSaturation";
                                        MinMin = -50;
                                        MaxMax = 500;
                                        break;

                                    case "pH":
                                        QuantitySymbol = "pH";
                                        Quantity = "ProtonActivity";
                                        MinMin = -1;
                                        MaxMax = 15;
                                        break;

                                    case "RD":
                                        QuantitySymbol = "mV";
                                        Quantity = "Redox";
                                        MinMin = -1e9;
                                        MaxMax = 1e9;
                                        break;

                                    case "sL/h":
                                        Quantity = "GasFlow";
                                        // For example, a path containing '/Overlay/' lowercases to
                                        // contain '/overlay' and gives 'Gas.OF'; any other path
                                        // gives 'Gas.F'. Only this test ignores case; the '/Pump'
                                        // and '/RD/' tests do not.
                                        QuantitySymbol = RelativeUrl.ToLower().Contains("/overlay") ? "Gas.OF" : "Gas.F";
                                        MinMin = -10;
                                        MaxMax = 1e9;
                                        break;

                                    case "mL/h":
                                        // Pump paths get the pump flow symbol and the LiquidFlow
                                        // quantity; other paths get 'F' and keep whatever Quantity
                                        // they had. MinMin and MaxMax are not assigned here, so
                                        // they keep their earlier values, which are zero on a
                                        // fresh instance.
                                        if (RelativeUrl.Contains("/Pump"))
                                        {
                                            var match = new Regex(".*Pump(\\D)").Match(RelativeUrl);
                                            if (match.Groups.Count == 2)
                                            {
                                                QuantitySymbol = "Pump.F";
                                                Quantity = "LiquidFlow";
                                            }
                                        }
                                        else
                                        {
                                            QuantitySymbol = "F";
                                        }
                                        break;

                                    case "%":
                                        QuantitySymbol = "X";
                                        Quantity = "QuantityConcentration";
                                        MinMin = -1e9;
                                        MaxMax = 1e9;
                                        break;

                                    case "mL":
                                        if (RelativeUrl.Contains("/Pump"))
                                        {
                                            var match = new Regex(".*Pump(\\D)").Match(RelativeUrl);
                                            if (match.Groups.Count == 2)
                                            {
                                                QuantitySymbol = "Pump.V";
                                            }
                                        }
                                        else
                                        {
                                            QuantitySymbol = "V";
                                        }
                                        // Every 'mL' path gets the Volume quantity; 'mL/h' names
                                        // LiquidFlow only for pump paths.
                                        Quantity = "Volume";
                                        MinMin = -1e9;
                                        MaxMax = 1e9;
                                        break;

                                    case "rpm":
                                        QuantitySymbol = "N";
                                        Quantity = "Revolution";
                                        MinMin = -1e9;
                                        MaxMax = 1e9;
                                        break;

                                    case "mV":
                                    case "V":
                                        // Case-sensitive. A path such as '/Reactor/RD/Value' is
                                        // treated as a redox reading with symbol 'RD', while
                                        // '/Reactor/Probe' gives voltage 'U'.
                                        if (RelativeUrl.Contains("/RD/"))
                                        {
                                            QuantitySymbol = "RD";
                                            Quantity = "Redox";
                                        }
                                        else
                                        {
                                            QuantitySymbol = "U";
                                            Quantity = "Voltage";
                                        }
                                        MinMin = -1e9;
                                        MaxMax = 1e9;
                                        break;

                                    case "mMol/h":
                                        QuantitySymbol = "TR";
                                        Quantity = "TransferRate";
                                        MinMin = -1e9;
                                        MaxMax = 1e9;
                                        break;

                                    case "mMol":
                                        QuantitySymbol = "VT";
                                        Quantity = "TotalTransfer";
                                        MinMin = -1e9;
                                        MaxMax = 1e9;
                                        break;

                                    // The text must use the same micro sign as the case label; a
                                    // visually similar character falls to the default case.
                                    case "µS":
                                        QuantitySymbol = "G";
                                        Quantity = "Conductance";
                                        MinMin = -1000;
                                        MaxMax = 1e9;
                                        break;

                                    case "g":
                                    case "kg":
                                        QuantitySymbol = "M";
                                        Quantity = "Mass";
                                        MinMin = -1e9;
                                        MaxMax = 1e9;
                                        break;

                                    case "nA":
                                        QuantitySymbol = "I";
                                        Quantity = "Current";
                                        MinMin = -1e9;
                                        MaxMax = 1e9;
                                        break;

                                    case "Ohm":
                                        QuantitySymbol = "R";
                                        Quantity = "Resistance";
                                        MinMin = -10;
                                        MaxMax = 1e9;
                                        break;

                                    case "bar":
                                        QuantitySymbol = "Pr";
                                        Quantity = "Pressure";
                                        MinMin = 0;
                                        MaxMax = 10;
                                        // depending on the system op pressure may vary 2 - 5 bar. (add 2x max to cover)
                                        break;

                                    case "mNm":
                                        QuantitySymbol = "MT";
                                        Quantity = "Torque";
                                        MinMin = -10;
                                        MaxMax = 1e9;
                                        break;

                                    case "sL":
                                        QuantitySymbol = "GasV";
                                        Quantity = "GasVolume";
                                        MinMin = -10;
                                        MaxMax = 1e9;
                                        break;

                                    case "µmol/s":
                                        QuantitySymbol = "PF";
                                        Quantity = "PhotonFlow";
                                        MinMin = -10;
                                        MaxMax = 1e9;
                                        break;

                                    // No Quantity is assigned for this unit, so one set earlier in
                                    // the list or by an earlier call is kept, and it decides
                                    // whether the conversion after the loop applies.
                                    case "µmol":
                                        QuantitySymbol = "PFT";
                                        MinMin = -10;
                                        MaxMax = 1e9;
                                        break;

                                    case "mA":
                                        QuantitySymbol = "I";
                                        Quantity = "Current";
                                        MinMin = -1000;
                                        MaxMax = 1000;
                                        break;

                                    // As with 'µmol', only the symbol and limits change, and
                                    // Quantity is left as it was.
                                    case "W":
                                        QuantitySymbol = "P";
                                        MinMin = -10000;
                                        MaxMax = 10000;
                                        break;

                                    // An empty unit, 's' and the default case change only the
                                    // limits, setting them to a wide plus or minus 1e9.
                                    case "":
                                        MinMin = -1e9;
                                        MaxMax = 1e9;
                                        break;

                                    case "s":
                                        MinMin = -1e9;
                                        MaxMax = 1e9;
                                        break;

                                    default:
                                        MinMin = -1e9;
                                        MaxMax = 1e9;
                                        break;
                                }
                            }
                            break;
                        case PropertyID.Description:
                            // Unlike the other cases, a null description is stored as an empty
                            // string instead of being skipped.
                            Description = propertyData.Value?.ToString() ?? string.Empty;
                            break;
                        case PropertyID.HighEU:
                            if (propertyData.Value != null)
                            {
                                // HighEU and LowEU must be boxed doubles. They are switching
                                // limits in the server's unit and are converted after the loop
                                // together with the outer limits.
                                Max = (double)propertyData.Value;
                            }
                            break;
                        case PropertyID.LowEU:
                            if (propertyData.Value != null)
                            {
                                Min = (double)propertyData.Value;
                            }
                            break;
                        case PropertyID.FractionalDigits:
                            if (propertyData.Value != null)
                            {
                                // The entry must hold a boxed int.
                                FractionalDigits = (int)propertyData.Value;
                            }
                            break;
                        case PropertyID.Information:
                            if (propertyData.Value != null)
                            {
                                // A bit mask. For example, 5 (binary 101) sets Logging and
                                // NoQuantityConversion and clears Overview; bits above the third
                                // are ignored.
                                int num = (int)propertyData.Value;
                                Logging = (num & 1) > 0;
                                Overview = (num & 2) > 0;
                                NoQuantityConversion = (num & 4) > 0;
                            }
                            break;
                        // These IDs are accepted and ignored; only IDs outside every case are
                        // logged as errors.
                        case PropertyID.Unknown:
                        case PropertyID.DataType:
                        case PropertyID.ScanRate:
                        case PropertyID.EuType:
                        case PropertyID.HighIR:
                        case PropertyID.LowIR:
                        case PropertyID.CloseLabel:
                        case PropertyID.OpenLabel:
                        case PropertyID.TimeZone:
                        case PropertyID.MinimumValue:
                        case PropertyID.MaximumValue:
                        case PropertyID.PatternType:
                        case PropertyID.History:
                            break;
                        default:
                            Logger.Error(string.Format("Unknown property: '{0}' for '{1}'", propertyData.ID, RelativeUrl));
                            break;
                    }
                }
                // Runs after the loop so that Value, Quantity, EU and the limits from this call
                // are all in place. For example, take a double value with Quantity 'Temperature'
                // and EU '°C', whose selected unit has another EU. EU switches to that unit,
                // NeedsQuantityConversion is set, and MinMin -10 and MaxMax 200 are converted into
                // the selected unit.
                if (DataType == typeof(double) && !string.IsNullOrEmpty(Quantity) && !NoQuantityConversion)
                {
                    var quantityInfo = client.QuantityManager.QuantityInformation(Quantity);
                    // An empty selection or an empty unit EU means there is no usable target unit,
                    // so EU, decimals and limits stay as the server sent them.
                    if (!string.IsNullOrEmpty(quantityInfo.Selected))
                    {
                        var unitInfo = client.QuantityManager.UnitInformation(Quantity, quantityInfo.Selected);
                        if (!string.IsNullOrEmpty(unitInfo.EU))
                        {
                            // The decimals come from the selected unit even when its EU already
                            // matches the server's EU.
                            FractionalDigits = unitInfo.Decimals;
                            if (EU != unitInfo.EU)
                            {
                                Logger.Info($"Changed EU for '{RelativeUrl}' from '{EU}' to '{unitInfo.EU}'");
                                EU = unitInfo.EU;
                                // Only ever set to true, never cleared here, so once set the Value
                                // getter keeps converting double values on every read.
                                NeedsQuantityConversion = true;
                            }
                            // The limits are converted in place from whatever the fields hold at
                            // this moment, whether they were set in this call or kept from an
                            // earlier one.
                            MinMin = client.QuantityManager.DefaultToSelected(Quantity, MinMin);
                            Min = client.QuantityManager.DefaultToSelected(Quantity, Min);
                            Max = client.QuantityManager.DefaultToSelected(Quantity, Max);
                            MaxMax = client.QuantityManager.DefaultToSelected(Quantity, MaxMax);
                        }
                    }
                }
                return true;
            }
            return false;
        }

        public void OnValueChanged()
        {
            // Copied to a local first so a subscriber removed between the null check and the call
            // cannot leave a null delegate to invoke.
            ValueChangedEventHandler valueChanged = ValueChanged;
            if (valueChanged == null)
                return;
            valueChanged(this);
        }

        public void ReadValue()
        {
            // Value is assigned last, so ValueChanged handlers already see the new quality and
            // timestamp.
            client.Read(RelativeUrl, out var itemData);
            Quality = itemData.Quality;
            QualityGood = itemData.Quality == QualityType.good;
            Timestamp = itemData.Timestamp;
            Value = itemData.Value;
        }

        public void SetHistory(History history)
        {
            // Serialises concurrent SetHistory calls so History and HistoryLoaded are updated
            // together.
            lock (setHistoryLock)
            {
                // A null history keeps the current one, which is the empty History from the
                // constructor until it is replaced.
                if (history != null)
                    History = history;
                //we set it to true even if trending isn't supported
                //otherwise it will spam the endless read requests to server
                HistoryLoaded = true;
            }
        }

        /// <summary>
        /// DataType shows System.Void while the value is null.
        /// </summary>
        public override string ToString() => $"Name:'{RelativeUrl}' Type:'{DataType}'";

        public void WriteValue(object newValue)
        {
            // Sends the value unconverted and does not update the local Value, which changes only
            // when Value is assigned again.
            client.Write(RelativeUrl, newValue);
        }

        /// <summary>
        /// Classifies by OPC UA status code severity: Good maps to good, Uncertain to uncertain,
        /// and everything else, including every Bad code, to bad.
        /// </summary>
        private static QualityType StatusCodeBitsToQualityType(uint statusCodeBits)
        {
            var statusCode = new StatusCode(statusCodeBits);
            if (StatusCode.IsGood(statusCode))
            {
                return QualityType.good;
            }
            else if (StatusCode.IsUncertain(statusCode))
            {
                return QualityType.uncertain;
            }
            return QualityType.bad;
        }
    }
}
