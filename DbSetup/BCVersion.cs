namespace DbSetup
{
    /// <summary>
    /// The program version and the time that remains on it.
    /// </summary>
    public class BCVersion
    {
        public decimal BCVersionID { get; set; }
        public string BCVersionName { get; set; }
        public int? TimeRemaining { get; set; }
    }
}
