/*
 * Holds one data-log row tied to a loop by LoopID as a plain record: a decimal DataLogID, a
 * timestamp, nullable float readings and tuning values, and Mode and Units strings. Every property
 * just reads or writes its private field, with no validation, conversion or change notification,
 * so the members can be filled and read in any order.
 */
using System;

namespace DbSetup
{
    #region DATA LOG
    /// <summary>
    /// Summary description for DataLog.
    /// </summary>
    public class DataLog
    {
        /// <summary>
        /// Record key, declared as decimal rather than int; the setter stores any value, including
        /// zero or a negative one, without checks.
        /// </summary>
        private decimal dataLogID;
        /// <summary>
        /// Same decimal type as Loops.LoopID, so a row can be matched to a loop by this value.
        /// </summary>
        private decimal loopID;
        /// <summary>
        /// Not nullable: if never set it reads as DateTime.MinValue, so an unset time cannot be
        /// told apart from that date.
        /// </summary>
        private DateTime dateTime;
        /// <summary>
        /// The readings from here on are float?, so a missing value stays null instead of becoming
        /// 0; reading .Value on a null one throws InvalidOperationException.
        /// </summary>
        private float? sP;
        private float? pV;
        private float? output;
        /// <summary>
        /// Mode and Units are free strings with no allowed-values check and may be null.
        /// </summary>
        private string mode;
        private string units;
        private float? proportional;
        private float? integral;
        private float? derivative;
        private float? deadband;
        private float? totalizer;
        /// <summary>
        /// ControlMode is numeric (float?), separate from the string Mode above; setting one does
        /// not touch the other.
        /// </summary>
        private float? controlMode;
        private float? spl;
        private float? sph;
        /// <summary>
        /// Unused1 to Unused5 behave exactly like the other nullable values, with plain get and
        /// set.
        /// </summary>
        private float? unused1;
        private float? unused2;
        private float? unused3;
        private float? unused4;
        private float? unused5;

        public decimal DataLogID
        {
            get
            {
                return dataLogID;
            }
            set
            {
                dataLogID = value;
            }
        }

        public decimal LoopID
        {
            get
            {
                return loopID;
            }
            set
            {
                loopID = value;
            }
        }

        /// <summary>
        /// Exposed as Datetime with a lower-case t, so any code that binds or maps by property name
        /// must use this spelling.
        /// </summary>
        public DateTime Datetime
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

        public float? SP
        {
            get
            {
                return sP;
            }
            set
            {
                sP = value;
            }
        }

        public float? PV
        {
            get
            {
                return pV;
            }
            set
            {
                pV = value;
            }
        }

        public float? Output
        {
            get
            {
                return output;
            }
            set
            {
                output = value;
            }
        }

        public string Mode
        {
            get
            {
                return mode;
            }
            set
            {
                mode = value;
            }
        }

        public string Units
        {
            get
            {
                return units;
            }
            set
            {
                units = value;
            }
        }
        public float? Proportional
        {
            get
            {
                return proportional;
            }
            set
            {
                proportional = value;
            }
        }
        public float? Integral
        {
            get
            {
                return integral;
            }
            set
            {
                integral = value;
            }
        }
        public float? Derivative
        {
            get
            {
                return derivative;
            }
            set
            {
                derivative = value;
            }
        }
        public float? Deadband
        {
            get
            {
                return deadband;
            }
            set
            {
                deadband = value;
            }
        }
        public float? Totalizer
        {
            get
            {
                return totalizer;
            }
            set
            {
                totalizer = value;
            }
        }
        public float? ControlMode
        {
            get
            {
                return controlMode;
            }
            set
            {
                controlMode = value;
            }
        }
        public float? SPL
        {
            get
            {
                return spl;
            }
            set
            {
                spl = value;
            }
        }
        public float? SPH
        {
            get
            {
                return sph;
            }
            set
            {
                sph = value;
            }
        }
        public float? Unused1
        {
            get
            {
                return unused1;
            }
            set
            {
                unused1 = value;
            }
        }
        public float? Unused2
        {
            get
            {
                return unused2;
            }
            set
            {
                unused2 = value;
            }
        }
        public float? Unused3
        {
            get
            {
                return unused3;
            }
            set
            {
                unused3 = value;
            }
        }
        public float? Unused4
        {
            get
            {
                return unused4;
            }
            set
            {
                unused4 = value;
            }
        }
        public float? Unused5
        {
            get
            {
                return unused5;
            }
            set
            {
                unused5 = value;
            }
        }
    }
    #endregion
}
