namespace EvreRen.OPC.Client
{
    /// <summary>
    ///     Represents the OPC authentication modes.
    /// </summary>
    public enum AuthenticationMode
    {
        /// <summary>
        ///     The client connects without a username and password.
        /// </summary>
        Anonymous,

        /// <summary>
        ///     The client connects with a username and password.
        /// </summary>
        UserName,

        /// <summary>
        ///     The client connects with a certificate.
        /// </summary>
        Certificate,

        /// <summary>
        ///     The client connects with a IssuedToken.
        /// </summary>
        /// <remarks>Only OPC-UA.</remarks>
        IssuedToken,

        /// <summary>
        ///     Not supported yet.
        /// </summary>
        JWT,

        /// <summary>
        ///     UserName under the name BCDataLogger uses.
        /// </summary>
        UsernameAndPassword = UserName,

        /// <summary>
        ///     UserName under the name SelLoops uses.
        /// </summary>
        UserNamePassword = UserName
    }
}
