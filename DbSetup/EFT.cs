/*
 * Holds one EFT record: a decimal EFTID, a start and end time, and an Assumed flag, each a plain
 * get and set over a private field with no checks.
 */
using System;


namespace DbSetup
{
    #region EFT
    /// <summary>
    /// Summary description for EFT.
    /// </summary>
    public class EFT
    {
        private decimal eftID;
        /// <summary>
        /// Nothing keeps EndTime at or after StartTime, and both read DateTime.MinValue until set.
        /// </summary>
        private DateTime startTime;
        private DateTime endTime;
        /// <summary>
        /// Defaults to false until set.
        /// </summary>
        private bool assumed;


        public decimal EFTID
        {
            get
            {
                return eftID;
            }
            set
            {
                eftID = value;
            }
        }

        public DateTime StartTime
        {
            get
            {
                return startTime;
            }
            set
            {
                startTime = value;
            }
        }

        public DateTime EndTime
        {
            get
            {
                return endTime;
            }
            set
            {
                endTime = value;
            }
        }

        public bool Assumed
        {
            get
            {
                return assumed;
            }
            set
            {
                assumed = value;
            }
        }


    }

    #endregion
}
