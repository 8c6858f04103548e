using System;

namespace DbSetup
{
    /// <summary>
    /// One event a user entered: when, who and what.
    /// </summary>
    public class UserDefinedEventLog
    {
        public decimal EventID { get; set; }
        public DateTime TimeStamp { get; set; }
        public string UserName { get; set; }
        public string Comments { get; set; }
    }
}
