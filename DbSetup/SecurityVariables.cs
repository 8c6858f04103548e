namespace DbSetup
{
    /// <summary>
    /// The security settings: the log-off time and whether security is on.
    /// </summary>
    public class SecurityVariables
    {
        public decimal SecurityVariableID { get; set; }
        public string LogOffTime { get; set; }
        public bool SecurityEnabled { get; set; }
    }
}
