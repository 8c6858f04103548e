using System;

namespace DbSetup
{
    /// <summary>
    /// One alarm event of a loop: type, activity, time, value and who acknowledged it.
    /// </summary>
    public class AlarmLog
    {
        public decimal AlarmLogID { get; set; }
        public decimal AlarmID { get; set; }
        public decimal LoopID { get; set; }
        public string Type { get; set; }
        public string Activity { get; set; }
        public DateTime Datetime { get; set; }
        public float? Value { get; set; }
        public string AcknowledgeBy { get; set; }
    }
}
