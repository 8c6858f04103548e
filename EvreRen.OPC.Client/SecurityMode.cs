namespace EvreRen.OPC.Client
{
    /// <summary>
    ///     Represents an OPC protocols securitymode.
    /// </summary>
    public enum SecurityMode
    {
        /// <summary>
        ///     WCF only
        /// </summary>
        Invalid,

        /// <summary>
        ///     No security
        /// </summary>
        None,

        /// <summary>
        ///     OPC-UA only
        /// </summary>
        Sign,

        /// <summary>
        ///     OPC-UA and HTTPS
        /// </summary>
        SignAndEncrypt
    }
}
