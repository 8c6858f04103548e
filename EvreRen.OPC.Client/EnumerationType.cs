namespace EvreRen.OPC.Client
{
    /// <summary>
    ///     Represents an OPC variable euType
    /// </summary>
    public enum EnumerationType
    {
        /// <summary>
        ///     no enumeration
        /// </summary>
        NoEnum,

        /// <summary>
        ///     enumeration where the euInfo denotes an upper and lower engineering bound
        /// </summary>
        Analog,

        /// <summary>
        ///     enumeration where the euInfo contains a 1-based array of states
        /// </summary>
        Enumerated
    }
}
