namespace DbSetup
{
    /// <summary>
    /// One pen of a trend view: the loop and parameter it draws, its scale, time window and colour.
    /// </summary>
    public class Trend
    {
        public decimal RecordID { get; set; }
        public decimal TrendID { get; set; }
        public int TrendPOS { get; set; }
        public string TrendViewName { get; set; }
        public decimal LoopID { get; set; }
        public string Param { get; set; }
        public string Format { get; set; }
        public float? DisplayHigh { get; set; }
        public float? DisplayLow { get; set; }
        public int StartTime { get; set; }
        public int EndTime { get; set; }
        public string Color { get; set; }
        public decimal RecipeID { get; set; }
    }
}
