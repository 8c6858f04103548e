/*
 * Holds one event-log entry: a decimal EventID, a timestamp, a description, an optional numeric
 * value, a user name and comments, all plain get and set over private fields.
 */
using System;

namespace DbSetup
{
    #region EVENT LOG
    /// <summary>
    /// Summary description for EventLog.
    /// </summary>
    public class EventLog
    {
        private decimal eventID;
        private DateTime dateTime;
        private string description;
        private float? value1;
        private string userName;
        private string comments;

        public decimal EventID
        {
            get
            {
                return eventID;
            }
            set
            {
                eventID = value;
            }
        }

        /// <summary>
        /// Exposed as TimeStamp over the field dateTime; until set it reads DateTime.MinValue.
        /// </summary>
        public DateTime TimeStamp
        {
            get
            {
                return dateTime;
            }
            set
            {
                dateTime = value;
            }
        }

        public string Description
        {
            get
            {
                return description;
            }
            set
            {
                description = value;
            }
        }

        /// <summary>
        /// Backed by value1: inside the setter, value is the incoming argument, so value1 = value
        /// stores it. Being float?, it stays null when no number was recorded.
        /// </summary>
        public float? Value
        {
            get
            {
                return value1;
            }
            set
            {
                value1 = value;
            }
        }

        public string UserName
        {
            get
            {
                return userName;
            }
            set
            {
                userName = value;
            }
        }

        public string Comments
        {
            get
            {
                return comments;
            }
            set
            {
                comments = value;
            }
        }
    }
    #endregion
}
