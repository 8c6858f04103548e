namespace EvreRen.OPC.Client
{
    /// <summary>
    ///     Defines the event handler for connection state changed event
    /// </summary>
    public delegate void ConnectionStateChangedEventHandler(ConnectionState connectionState);
}
