using System;

namespace EvreRen.OPC.Client
{
    /// <summary>
    ///     Represents an OPC variable
    /// </summary>
    public struct ItemData
    {
        /// <summary>
        ///     The variable name
        /// </summary>
        public string Name;

        /// <summary>
        ///     The variable timestamp
        /// </summary>
        public DateTime Timestamp;

        /// <summary>
        ///     The variable value
        /// </summary>
        public object Value;

        /// <summary>
        ///     The variable quality
        /// </summary>
        public QualityType Quality;
    }
}
