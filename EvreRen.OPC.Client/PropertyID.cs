namespace EvreRen.OPC.Client
{
    /// <summary>
    ///     Has all properties (channels) of an OPC variable
    /// </summary>
    public enum PropertyID
    {
        /// <summary>
        ///     Unknown property, if vendor-specific properties are used
        /// </summary>
        Unknown,

        /// <summary>
        ///     Value type
        /// </summary>
        DataType = 1,
        /// <summary>
        /// Values are implicit and follow DataType = 1, so Value is 2, Quality 3, and so on up to
        /// EuInfo at 8.
        /// </summary>
        Value,
        Quality,
        Timestamp,
        AccessRights,
        ScanRate,
        EuType,
        EuInfo,

        /// <summary>
        ///     Engineering Unit
        /// </summary>
        EngineeringUnits = 100,
        /// <summary>
        /// Description is 101, and the count runs on to MaximumValue at 110, which is why
        /// ValuePrecision at 111 directly follows it.
        /// </summary>
        Description,
        HighEU,
        LowEU,
        HighIR,
        LowIR,
        CloseLabel,
        OpenLabel,
        TimeZone,
        MinimumValue,
        MaximumValue,
        ValuePrecision = 111,
        FractionalDigits = 2142,
        /// <summary>
        /// Information is 2143, PatternType 2144, History 2145 and Quantity 2146.
        /// </summary>
        Information,

        /// <summary>
        ///     Automation Object
        /// </summary>
        PatternType,

        /// <summary>
        ///     Process Data History
        /// </summary>
        History,

        /// <summary>
        ///     Property used for Quantity conversion
        /// </summary>
        Quantity
    }
}
