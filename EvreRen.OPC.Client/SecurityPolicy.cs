namespace EvreRen.OPC.Client
{
    /// <summary>
    ///     Represents an OPC protocols securitypolicy.
    /// </summary>
    /// <remarks>OPC-UA only</remarks>
    public enum SecurityPolicy
    {
        /// <summary>
        /// None is 0, the default; member order fixes the numeric values.
        /// </summary>
        None,
        Basic128Rsa15,
        Basic256,
        Basic256SHA256,
        Aes128_Sha256_RsaOaep,
        Aes256_Sha256_RsaPss
    }
}
