namespace EvreRen.OPC.Client
{
    /// <summary>
    ///     Defines the state of the connection
    /// </summary>
    public enum ConnectionState
    {
        /// <summary>
        ///     The client is disconnected.
        /// </summary>
        Disconnected,

        /// <summary>
        ///     The client is connected.
        /// </summary>
        Connected
    }
}
