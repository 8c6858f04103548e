/*
 * Holds one named item on an OPC server and reaches that server only through the parent client
 * passed in at construction. GetProperties asks the client for a list of property records and maps
 * each record by ID onto the variable's value, quality, timestamp, access rights, range and unit
 * fields. ReadValue refreshes value, quality and timestamp, and WriteValue forwards a single-item
 * write. Every assignment to Value, whether from a read, a property fetch or a caller, raises
 * ValueChanged. History is replaced under a per-instance lock by SetHistory, which also marks it
 * as loaded.
 */
using EvreRen.Common;
using EvreRen.OPC.Client.Interfaces;
using System;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace EvreRen.OPC.Client
{
    public class Variable : IVariable
    {
        /// <summary>
        /// One logger is shared by all instances. Here it is used only to report property IDs that
        /// no case handles.
        /// </summary>
        private static readonly NLog.Logger Logger = NLog.LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Every server call and the ServerUrl property go through this client. It is set once in
        /// the constructor and never replaced.
        /// </summary>
        private readonly IClientBase client;
        /// <summary>
        /// This lock is per instance and is taken only by SetHistory, so concurrent SetHistory
        /// calls replace History and set HistoryLoaded one at a time.
        /// </summary>
        private readonly object setHistoryLock = new object();
        /// <summary>
        /// This is the backing field for Value. DataType is computed from it on each read, so the
        /// reported type follows whatever was last assigned.
        /// </summary>
        private object value;

        /// <summary>
        /// Value changed event
        /// </summary>
        public event ValueChangedEventHandler ValueChanged;

        /// <summary>
        /// Creates variable with provided client and name
        /// </summary>
        /// <param name="client">Parent client</param>
        /// <param name="name">Variable name</param>
        public Variable(IClientBase client, string name)
        {
            // RelativeUrl is fixed here. It is the key for every client call, and the
            // EngineeringUnits handling also matches text in it to choose pump, overlay and redox
            // symbols.
            RelativeUrl = name;
            this.client = client;
            // History starts as a fresh instance rather than null, and HistoryLoaded stays false
            // until SetHistory is called.
            History = new History();
        }

        /// <summary>
        /// Gets variable access right
        /// </summary>
        public AccessRightsType AccessRights { get; private set; }

        /// <summary>
        /// Gets variable data type (type of value variable can store)
        /// </summary>
        public Type DataType
        {
            get
            {
                // A null value reports typeof(void) instead of throwing. For example, after Value
                // = 3.5 this returns typeof(double), and after Value = null it returns
                // typeof(void) again.
                return value == null ? typeof(void) : value.GetType();
            }
        }

        /// <summary>
        /// Gets variable descriptor
        /// </summary>
        public string Description { get; private set; }

        /// <summary>
        /// Gets enumeration strings if present
        /// </summary>
        public string[] EnumerationStrings { get; private set; }

        /// <summary>
        /// Gets engineering units
        /// </summary>
        public string EU { get; private set; }

        /// <summary>
        /// Gets variable fractional digits
        /// </summary>
        public int FractionalDigits { get; private set; }

        /// <summary>
        /// Gets variable history
        /// </summary>
        public History History { get; private set; }

        /// <summary>
        /// Gets history loaded status
        /// </summary>
        public bool HistoryLoaded { get; set; }

        /// <summary>
        /// Gets variable name as it is on OPC server
        /// </summary>
        public string RelativeUrl { get; }

        /// <summary>
        /// Gets logging flag
        /// </summary>
        public bool Logging { get; private set; }

        /// <summary>
        /// Gets no quantity conversion flag
        /// </summary>
        public bool NoQuantityConversion { get; private set; }

        /// <summary>
        /// Gets the EU Max
        /// </summary>
        public double Max { get; private set; }

        /// <summary>
        /// Gets MaxMax
        /// </summary>
        public double MaxMax { get; private set; }

        /// <summary>
        /// Gets the EU Min
        /// </summary>
        public double Min { get; private set; }

        /// <summary>
        /// Gets MinMin
        /// </summary>
        public double MinMin { get; private set; }

        /// <summary>
        /// Gets overview flag
        /// </summary>
        public bool Overview { get; private set; }

        /// <summary>
        /// Gets a flag indicating if the variable quality is good
        /// </summary>
        public bool QualityGood { get; set; }

        /// <summary>
        /// Gets the variable quality
        /// </summary>
        public QualityType Quality { get; set; }

        /// <summary>
        /// Gets quantity symbol
        /// </summary>
        public string QuantitySymbol { get; private set; }

        /// <summary>
        /// Gets quantity
        /// </summary>
        public string Quantity { get; private set; }

        /// <summary>
        /// Gets or sets flag indicating if variable needs quantity conversion
        /// </summary>
        public bool NeedsQuantityConversion { get; set; }

        /// <summary>
        /// Gets scan rate
        /// </summary>
        public float ScanRate { get; private set; }

        /// <summary>
        /// Gets the server url
        /// </summary>
        public string ServerUrl
        {
            // The URL is not cached, so this always reflects the client's current ServerUrl.
            get { return client.ServerUrl; }
        }

        /// <summary>
        /// Gets variable timestamp (must be defined as UTC)
        /// </summary>
        public DateTime Timestamp { get; set; }

        /// <summary>
        /// Gets or sets variable value
        /// </summary>
        public object Value
        {
            get
            {
                return value;
            }
            set
            {
                // The event fires on every assignment, even when the new value equals the old one.
                // Handlers run synchronously on the thread that sets the value.
                this.value = value;
                OnValueChanged();
            }
        }

        /// <summary>
        /// Gets properties
        /// </summary>
        /// <param name="kind">Kind</param>
        /// <param name="suppressError">Supress error flag</param>
        /// <returns>Success status</returns>
        public bool GetProperties(PropertyValues kind, bool suppressError = false)
        {
            // The client fills the out list with one record per returned property. The records are
            // then applied in list order, so if an ID appears twice the later record wins.
            client.GetProperties(RelativeUrl, out System.Collections.Generic.List<PropertyData> properties, kind, suppressError);

            // When no records come back, the method returns false and changes nothing on the
            // variable.
            if (properties.Count == 0)
            {
                return false;
            }

            foreach (PropertyData property in properties)
            {
                switch (property.ID)
                {
                    case PropertyID.Value:
                        // Assigning through the Value property raises ValueChanged. Handlers may
                        // therefore run before later records, such as Quality or Timestamp, have
                        // been applied.
                        Value = property.Value;
                        break;

                    case PropertyID.Quality:
                        if (property.Value != null)
                        {
                            // Quality can arrive in several shapes depending on the client behind
                            // IClientBase. The checks below are tried in order, and the first
                            // matching type decides the result.
                            object value = property.Value;
                            if (value is QualityType qualityType)
                            {
                                Quality = qualityType;
                                QualityGood = qualityType == QualityType.good;
                            }
                            else if (property.Value is ServiceReference1.OPCQuality xmlQuality)
                            {
                                // The cast relies on the numeric values of the proxy's qualityBits
                                // lining up with QualityType. QualityGood is decided from the
                                // proxy enum itself, not from the cast result.
                                Quality = (QualityType)xmlQuality.QualityField;
                                QualityGood = xmlQuality.QualityField == ServiceReference1.qualityBits.good;
                            }
                            else if (property.Value is EvreRen.OPC.Client.XMLDA.Proxy.OPCQuality irisQuality)
                            {
                                Quality = (QualityType)irisQuality.QualityField;
                                QualityGood = irisQuality.QualityField == XMLDA.Proxy.qualityBits.good;
                            }
                            else if (property.Value is string strQuality)
                            {
                                // The string comparison is ordinal and case-sensitive. Only the
                                // exact text "good" counts as good; "Good" or any other string
                                // becomes bad.
                                Quality = strQuality == "good" ? QualityType.good : QualityType.bad;
                                QualityGood = strQuality == "good";
                            }
                            else if (value is short sQuality)
                            {
                                // A short is treated as a raw DA quality status and converted
                                // through the DA helper. QualityGood is true only when the raw
                                // number is exactly 192, whatever Quality the conversion returns.
                                Quality = DA.ClientDABase.DaQualityStatusToQualityType((TitaniumAS.Opc.Client.Da.OpcDaQualityStatus)sQuality);
                                QualityGood = sQuality == 192;
                            }
                            else
                            {
                                // Any other representation is treated as bad, so an unrecognized
                                // quality type never reads as good.
                                Quality = QualityType.bad;
                                QualityGood = false;
                            }
                        }
                        else
                        {
                            // With no quality value, only an E_WRITEONLY result sets QualityGood
                            // to true. Quality keeps its previous value, and any other result
                            // leaves both fields unchanged.
                            if (property.Result == "E_WRITEONLY")
                            {
                                QualityGood = true;
                            }
                        }

                        break;

                    case PropertyID.Timestamp:
                        if (property.Value != null)
                        {
                            // The value is unboxed directly to DateTime. ToUniversalTime treats a
                            // Local or Unspecified kind as local time and converts it, while a Utc
                            // value passes through unchanged.
                            Timestamp = ((DateTime)property.Value).ToUniversalTime();
                        }
                        else
                        {
                            if (property.Result == "E_WRITEONLY")
                            {
                                // Write-only items get DateTime.MinValue. Other null results leave
                                // the previous timestamp in place.
                                Timestamp = DateTime.MinValue;
                            }
                        }

                        break;

                    case PropertyID.AccessRights:
                        // Matching on ToString lets enum names, plain strings, qualified XML names
                        // and integers all map to the same right. For example, the integer 3
                        // becomes "3" and then ReadWriteable, and anything unlisted becomes
                        // Unknown.
                        switch (property.Value.ToString())
                        {
                            case "readable":
                            case @"http://opcfoundation.org/webservices/XMLDA/1.0/:readable":
                            case "1":
                                AccessRights = AccessRightsType.Readable;
                                break;

                            case "writable":
                            case "2":
                                AccessRights = AccessRightsType.Writeable;
                                break;

                            case "readWritable":
                            case "3":
                            case @"http://opcfoundation.org/webservices/XMLDA/1.0/:readWritable":
                                AccessRights = AccessRightsType.ReadWriteable;
                                break;

                            default:
                                AccessRights = AccessRightsType.Unknown;
                                break;
                        }
                        break;

                    case PropertyID.ScanRate:
                        // Convert.ToSingle accepts any numeric type or a numeric string. A null
                        // value gives 0, and unparsable text throws.
                        ScanRate = Convert.ToSingle(property.Value);
                        break;

                    case PropertyID.EuInfo:
                        if (property.Value == null)
                        {
                            break;
                        }

                        // Stripping "System." turns a full name like System.String[] into
                        // "String[]". Any other runtime type leaves EnumerationStrings as it was.
                        switch (property.Value.GetType().ToString().Replace("System.", string.Empty))
                        {
                            case "String[]":
                                EnumerationStrings = (String[])property.Value;
                                break;

                            case "Double[]":
                                double[] doubles = (Double[])property.Value;
                                // Each double is formatted with the invariant culture, so 1.5
                                // always becomes "1.5" and never "1,5", whatever the machine
                                // culture.
                                EnumerationStrings =
                                    doubles.Select(
                                        doubleValue => Convert.ToString(doubleValue, CultureInfo.InvariantCulture)).ToArray();
                                break;
                        }

                        break;

                    case PropertyID.Quantity:
                        if (property.Value == null)
                        {
                            break;
                        }

                        // This is a direct cast, so only a string value is accepted. In the four
                        // unit cases below that also set Quantity, whichever of the two records
                        // comes later in the list wins.
                        Quantity = (string)property.Value;
                        break;

                    case PropertyID.EngineeringUnits:
                        // The unit text picks QuantitySymbol, sometimes Quantity, and the
                        // MinMin/MaxMax bounds. Each case sets only the fields it names, so any
                        // field it skips keeps its earlier value.
                        EU = property.Value.ToString();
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
                                Quantity = "DO";
                                MinMin = -50;
                                MaxMax = 500;
                                break;

                            case "pH":
                                QuantitySymbol = "pH";
                                Quantity = "pH";
                                MinMin = -1;
                                MaxMax = 15;
                                break;

                            case "RD":
                                QuantitySymbol = "mV";
                                MinMin = -1e9;
                                MaxMax = 1e9;
                                break;

                            case "sL/h":
                                Quantity = "GasFlow";
                                // The overlay test lowercases the URL first, so ".../Overlay/..."
                                // and ".../overlay/..." both give "Gas.OF". Anything else gives
                                // "Gas.F".
                                QuantitySymbol = RelativeUrl.ToLower().Contains("/overlay") ? "Gas.OF" : "Gas.F";
                                MinMin = -10;
                                MaxMax = 1e9;
                                break;

                            case "mL/h":
                                // The "/Pump" test is case-sensitive. Matching URLs get the pump
                                // flow symbol, other URLs get "F", and both share the -10 to 1e9
                                // bounds.
                                if (RelativeUrl.Contains("/Pump"))
                                {
                                    Regex pumpRegex = new Regex(@".*Pump(\D)");
                                    Match pumpMatch = pumpRegex.Match(RelativeUrl);
                                    if (pumpMatch.Groups.Count == 2)
                                    {
                                        var pumpName = pumpMatch.Groups[1].Value;
                                        QuantitySymbol = "Pump.F";
                                    }
                                }
                                else
                                {
                                    QuantitySymbol = "F";
                                }
                                MinMin = -10;
                                MaxMax = 1e9;
                                break;

                            case "%":
                                QuantitySymbol = "X";
                                MinMin = -1e9;
                                MaxMax = 1e9;
                                break;

                            case "mL":
                                // This uses the same case-sensitive "/Pump" test as the flow case,
                                // choosing between the pump volume symbol and "V". Both branches
                                // use the wide ±1e9 bounds.
                                if (RelativeUrl.Contains("/Pump"))
                                {
                                    Regex pumpRegex = new Regex(@".*Pump(\D)");
                                    Match pumpMatch = pumpRegex.Match(RelativeUrl);
                                    if (pumpMatch.Groups.Count == 2)
                                    {
                                        var pumpName = pumpMatch.Groups[1].Value;
                                        QuantitySymbol = "Pump.V";
                                    }
                                }
                                else
                                {
                                    QuantitySymbol = "V";
                                }
                                MinMin = -1e9;
                                MaxMax = 1e9;
                                break;

                            case "rpm":
                                QuantitySymbol = "N";
                                MinMin = -1e9;
                                MaxMax = 1e9;
                                break;

                            case "mV":
                                // For mV, a "/RD/" segment selects the RD symbol and any other
                                // path selects "U". The "RD" unit case above maps the other way,
                                // to the "mV" symbol.
                                if (RelativeUrl.Contains("/RD/"))
                                {
                                    QuantitySymbol = "RD";
                                    MinMin = -1e9;
                                    MaxMax = 1e9;
                                }
                                else
                                {
                                    QuantitySymbol = "U";
                                    MinMin = -1e9;
                                    MaxMax = 1e9;
                                }
                                break;

                            case "mMol/h":
                                QuantitySymbol = "TR";
                                MinMin = -1e9;
                                MaxMax = 1e9;
                                break;

                            case "mMol":
                                QuantitySymbol = "VT";
                                MinMin = -1e9;
                                MaxMax = 1e9;
                                break;

                            // Here the lower bound is -1000 instead of the usual -10 or -1e9.
                            case "µS":
                                QuantitySymbol = "G";
                                MinMin = -1000;
                                MaxMax = 1e9;
                                break;

                            case "g":
                            case "kg":
                                QuantitySymbol = "M";
                                MinMin = -1e9;
                                MaxMax = 1e9;
                                break;

                            case "nA":
                                QuantitySymbol = "I";
                                MinMin = -1e9;
                                MaxMax = 1e9;
                                break;

                            // This is the only case with a lower bound of 0, giving a pressure
                            // range of 0 to 10.
                            case "bar":
                                QuantitySymbol = "Pr";
                                MinMin = 0;
                                MaxMax = 10;
                                break;

                            case "Ohm":
                                QuantitySymbol = "R";
                                MinMin = -10;
                                MaxMax = 1e9;
                                break;

                            case "mNm":
                                QuantitySymbol = "MT";
                                MinMin = -10;
                                MaxMax = 1e9;
                                break;

                            case "sL":
                                QuantitySymbol = "Gas.V";
                                MinMin = -10;
                                MaxMax = 1e9;
                                break;

                            case "µmol/s":
                                QuantitySymbol = "PF";
                                MinMin = -10;
                                MaxMax = 1e9;
                                break;

                            case "µmol":
                                QuantitySymbol = "PFT";
                                MinMin = -10;
                                MaxMax = 1e9;
                                break;

                            case "mA":
                                QuantitySymbol = "I";
                                MinMin = -1000;
                                MaxMax = 1000;
                                break;

                            case "W":
                                QuantitySymbol = "P";
                                MinMin = -10000;
                                MaxMax = 10000;
                                break;

                            // An empty unit, "s" and any unlisted unit only widen the bounds to
                            // ±1e9. QuantitySymbol and Quantity keep whatever was set before, or
                            // stay null if nothing set them.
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

                        break;

                    case PropertyID.Description:
                        // ToString accepts any value type. A null value here would throw.
                        Description = property.Value.ToString();
                        break;

                    case PropertyID.HighEU:
                        if (property.Value == null)
                        {
                            break;
                        }

                        // Switching on the runtime type name picks the matching unboxing cast,
                        // because unboxing a boxed int straight to double throws
                        // InvalidCastException. For example, a boxed 100u gives "UInt32" and Max =
                        // 100.0, while other types such as Int64 leave Max unchanged.
                        switch (property.Value.GetType().Name)
                        {
                            case "Int32":
                                Max = (int)property.Value;
                                break;

                            case "UInt32":
                                Max = (uint)property.Value;
                                break;

                            case "UInt16":
                                Max = (ushort)property.Value;
                                break;

                            case "Single":
                                Max = (float)property.Value;
                                break;

                            case "Double":
                                Max = (double)property.Value;
                                break;
                        }

                        break;

                    case PropertyID.LowEU:
                        if (property.Value == null)
                        {
                            break;
                        }

                        // Low EU uses the same unboxing by type name as High EU; unlisted numeric
                        // types leave Min unchanged.
                        switch (property.Value.GetType().Name)
                        {
                            case "Int32":
                                Min = (int)property.Value;
                                break;

                            case "UInt32":
                                Min = (uint)property.Value;
                                break;

                            case "UInt16":
                                Min = (ushort)property.Value;
                                break;

                            case "Single":
                                Min = (float)property.Value;
                                break;

                            case "Double":
                                Min = (double)property.Value;
                                break;
                        }

                        break;

                    case PropertyID.FractionalDigits:
                        {
                            if (property.Value == null)
                            {
                                break;
                            }
                            // This unboxes straight to int, so only an Int32 value is accepted.
                            FractionalDigits = (int)property.Value;
                        }
                        break;

                    case PropertyID.Information:
                        if (property.Value == null)
                        {
                            break;
                        }

                        // The value is read as bit flags: bit 0 sets Logging, bit 1 sets Overview
                        // and bit 2 sets NoQuantityConversion. For example, 5 gives true, false,
                        // true, and higher bits are ignored.
                        Logging = ((int)property.Value & 1) > 0;
                        Overview = ((int)property.Value & 2) > 0;
                        NoQuantityConversion = ((int)property.Value & 4) > 0;
                        break;

                    // These IDs are recognized but deliberately ignored, so they never reach the
                    // error log.
                    case PropertyID.Unknown:
                    case PropertyID.DataType:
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
                        // An unhandled ID is logged and the loop moves on to the next record, so
                        // one odd property does not stop the rest.
                        Logger.Error("Unknown property: '{0}'", property.ID);
                        break;
                }
            }
            // True only means that at least one record came back. It does not mean every record
            // was recognized or applied.
            return true;
        }

        /// <summary>
        /// Read OPC variable from the server
        /// </summary>
        public void ReadValue()
        {
            // The client fills itemData for this single item, and no result status is checked
            // before its fields are copied.
            client.Read(RelativeUrl, out ItemData itemData);
            // Value is assigned last so that, when ValueChanged fires, handlers already see the
            // new Quality, QualityGood and Timestamp.
            Quality = itemData.Quality;
            QualityGood = itemData.Quality == QualityType.good;
            Timestamp = itemData.Timestamp.ToUniversalTime();
            Value = itemData.Value;
        }

        /// <summary>
        /// Set history with locking
        /// </summary>
        /// <param name="history">Variable history</param>
        public void SetHistory(History history)
        {
            // A null argument keeps the current History but still sets HistoryLoaded, so the flag
            // records that SetHistory ran, not that new data arrived.
            lock (setHistoryLock)
            {
                if (history != null)
                {
                    History = history;
                }
                HistoryLoaded = true;
            }
        }

        /// <summary>
        /// Print variable information
        /// </summary>
        /// <returns>A string that represents the current object</returns>
        public override string ToString()
        {
            // QualityGood prints as True or False, and an unset value prints type "Void". For
            // example: Name:'X' Type:'Double' Quality:'True'.
            return string.Format(CultureInfo.InvariantCulture, "Name:'{0}' Type:'{1}' Quality:'{2}'", RelativeUrl, DataType.Name, QualityGood);
        }

        /// <summary>
        /// Write OPC variable to the server
        /// </summary>
        /// <param name="newValue">New value</param>
        public void WriteValue(object newValue)
        {
            // The write is sent as one-element arrays. The local Value is not updated and
            // ValueChanged does not fire; the new value appears only after a later ReadValue or
            // GetProperties.
            client.Write(new[] { RelativeUrl }, new[] { newValue });
        }

        /// <summary>
        /// Currently not supported, just returns the value
        /// </summary>
        /// <param name="selectedValue">Selected value</param>
        /// <returns></returns>
        public double QuantityDefaultFromSelected(double selectedValue)
        {
            // Quantity and QuantitySymbol play no part here, so 42.0 in always gives 42.0 out.
            return selectedValue;
        }

        /// <summary>
        /// Call value changed event
        /// </summary>
        public void OnValueChanged()
        {
            // The null-conditional call makes raising the event with no subscribers a no-op, and
            // the variable itself is passed to handlers. Because the method is public, callers can
            // notify subscribers without assigning a new value.
            ValueChanged?.Invoke(this);
        }
    }
}
