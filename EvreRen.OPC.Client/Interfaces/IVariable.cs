using System;
using EvreRen.Common;

namespace EvreRen.OPC.Client.Interfaces
{
    /// <summary>
    ///     Represents an OPC variable in general
    /// </summary>
    public interface IVariable
    {
        /// <summary>
        ///     Defines the event to be catched when the value changes
        /// </summary>
        event ValueChangedEventHandler ValueChanged;

        /// <summary>
        ///     The accessRights of the servers variable
        /// </summary>
        AccessRightsType AccessRights { get; }

        /// <summary>
        ///     The datatype of the servers variable
        /// </summary>
        Type DataType { get; }

        /// <summary>
        ///     The description of the servers variable
        /// </summary>
        string Description { get; }

        /// <summary>
        ///     An array of enumation names. Available if the euType property is Enumerated.
        /// </summary>
        string[] EnumerationStrings { get; }

        /// <summary>
        ///     The engineering unit
        /// </summary>
        /// <remarks>Redundant, has been replaced by the Quantity Property built in a EvreRen.PhysicalQuantity.Manager</remarks>
        string EU { get; }

        /// <summary>
        ///     The number of fractional digits of the serversvariables value
        /// </summary>
        int FractionalDigits { get; }

        /// <summary>
        ///     If the variable has been loaded, only used by history data handling objects
        /// </summary>
        bool HistoryLoaded { get; set; }

        /// <summary>
        ///     The relative url[section1/section2/item name] to the variable. Mapped to the itemID of OPC Classic.
        /// </summary>
        string RelativeUrl { get; }

        /// <summary>
        ///     Data will be logged, true or false
        /// </summary>
        bool Logging { get; }

        /// <summary>
        ///     The servervariables maximum value
        /// </summary>
        double Max { get; }

        /// <summary>
        ///     The servervariables maximum value
        /// </summary>
        double MaxMax { get; }

        /// <summary>
        ///     The servervariables minimum value
        /// </summary>
        double Min { get; }

        /// <summary>
        ///     The servervariables minimum value
        /// </summary>
        double MinMin { get; }

        /// <summary>
        ///     Data will be managed by client, true or false
        /// </summary>
        bool Overview { get; }

        /// <summary>
        ///     If actual quality of the value is good
        /// </summary>
        bool QualityGood { get; set; }

        /// <summary>
        ///     The quality of the serversvariables value
        /// </summary>
        QualityType Quality { get; set; }

        /// <summary>
        ///     The serversvariables quantity symbol
        /// </summary>
        string QuantitySymbol { get; }

        /// <summary>
        ///     The serversvariables quantity type
        /// </summary>
        string Quantity { get; }

        /// <summary>
        ///     The rate in which the server invokes subscriped variables. Corresponds to the speed with which the server accesses the underlying device.
        /// </summary>
        /// <remarks>
        ///     0 means that the scan process tells the subscribing object the fastest rate it can obtain the data.
        ///     This rate can vary since the scan rate may change and the assigned scan rate may not be used.
        ///     It can be overridden on <see cref="IClientBase.AddVariable" />.
        /// </remarks>
        float ScanRate { get; }

        /// <summary>
        ///     The serversvariables url
        /// </summary>
        /// <remarks>HTTP, HTTPS, OPCUA.HTTPS</remarks>
        string ServerUrl { get; }

        /// <summary>
        ///     The serversvariables timestamp
        /// </summary>
        DateTime Timestamp { get; set; }

        /// <summary>
        ///     The serversvariables value
        /// </summary>
        object Value { get; set; }

        /// <summary>
        ///     Process data history compound object
        /// </summary>
        History History { get; }

        /// <summary>
        ///     Indicates whether variable has a [Quantity] Property to convert from, by a Manager
        /// </summary>
        /// <remarks>Only OPC-UA</remarks>
        bool NeedsQuantityConversion { get; set; }

        /// <summary>
        ///     If no long exists in a Manager for the servers quantity type
        /// </summary>
        bool NoQuantityConversion { get; }

        #region methods

        /// <summary>
        ///     Gets the list of meta data for this variable
        /// </summary>
        /// <param name="kind"><see cref="PropertyValues" />.</param>
        /// <param name="suppressError">Suppress the server error if true.</param>
        /// <returns>true if sucessful, otherwise false</returns>
        /// <remarks>Specific for OPC-Classics servers</remarks>
        bool GetProperties(PropertyValues kind = PropertyValues.Both, bool suppressError = false);

        /// <summary>
        ///     Assign a <see cref="History" /> object
        /// </summary>
        /// <param name="history"><see cref="History" /></param>
        void SetHistory(History history);

        /// <summary>
        ///     Reads the items value
        /// </summary>
        void ReadValue();

        /// <summary>
        ///     Writes the items value
        /// </summary>
        /// <param name="newValue">The value</param>
        void WriteValue(object newValue);

        /// <summary>
        ///     Converts a value of the default unit to a servers quantity
        /// </summary>
        /// <param name="selectedValue"></param>
        /// <returns><see cref="double" /></returns>
        double QuantityDefaultFromSelected(double selectedValue);
        #endregion
    }

    /// <summary>
    ///     Represents an OPC property values of static or dynamic quality.
    ///     Static properties may be cached in <see cref="CacheVariable" />
    /// </summary>
    public enum PropertyValues
    {
        /// <summary>
        ///     Dynamic properties
        /// </summary>
        /// <remarks>OPC-Classics</remarks>
        Dynamic,

        /// <summary>
        ///     Static properties
        /// </summary>
        /// <remarks>OPC-Classics</remarks>
        Static,

        /// <summary>
        ///     Both static and dynamic properties
        /// </summary>
        /// <remarks>OPC-Classics</remarks>
        Both
    }
}
