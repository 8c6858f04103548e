namespace EvreRen.OPC.Client
{
    /// <summary>
    ///     Represents an OPC variable accessRights.
    /// </summary>
    public enum AccessRightsType
    {
        /// <summary>
        /// Unknown is 0, so an unset field reads as Unknown.
        /// </summary>
        Unknown,
        Readable,
        Writeable,
        ReadWriteable
    }
}
