namespace DbSetup
{
    /// <summary>
    /// One alarm of a loop: its four limits, shutdown lists, priority and flags.
    /// </summary>
    public class Alarm
    {
        public decimal AlarmID { get; set; }
        public decimal LoopID { get; set; }
        public string Type { get; set; }
        public float? LoLoLim { get; set; }
        public float? LoLim { get; set; }
        public float? HiHiLim { get; set; }
        public float? HiLim { get; set; }
        public string LoShutDownList { get; set; }
        public string HiShutDownList { get; set; }
        public string Priority { get; set; }
        public bool Enable { get; set; }
        public bool Audible { get; set; }
        public string UserName { get; set; }
        public decimal RecipeID { get; set; }
    }
}
