namespace DbSetup
{
    /// <summary>
    /// One batch and whether it is running.
    /// </summary>
    public class RunningBatches
    {
        public decimal BatchID { get; set; }
        public string BatchName { get; set; }
        public bool Running { get; set; }
    }
}
