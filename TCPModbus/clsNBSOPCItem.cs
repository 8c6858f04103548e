/*
 * Holds the state of one named data point: its value, quality, time stamp, data type, whether it
 * may be written, update rate, retry count and loop number. Every property reads or writes its
 * backing field directly without checks, and the loop and controller classes create and configure
 * these items.
 */
using System;
using Microsoft.VisualBasic.CompilerServices;

namespace TCPModbus
{
    public class clsNBSOPCItem
    {

        private string msName;
        private bool mbWriteable;
        private Type msDataType;
        private int miUpdateRate;
        private object moValue;
        private OPCQuality miQuality;
        private DateTime mdTimeStamp;
        private int miRetryCount;
        private int miLoopNum;

        //Quality enums
        public enum OPCQuality : short
        {
            /// <summary>
            /// The values lie in one numeric range grouped around BAD 0, UNCERTAIN 64 and GOOD 192.
            /// For example, LAST_USABLE 68 is 64 + 4 and LOCAL_OVERRIDE 216 is 192 + 24, so compare
            /// whole values rather than testing single bits.
            /// </summary>
            BAD = 0,
            UNCERTAIN = 64,
            GOOD = 192,
            CONFIG_ERROR = 4,
            NOT_CONNECTED = 8,
            DEVICE_FAILURE = 12,
            SENSOR_FAILURE = 16,
            LAST_KNOWN = 20,
            COMM_FAILURE = 24,
            OUT_OF_SERVICE = 28,
            LAST_USABLE = 68,
            SENSOR_CAL = 80,
            EGU_EXCEEDED = 84,
            SUB_NORMAL = 88,
            LOCAL_OVERRIDE = 216
        }


        /// <summary>
        /// A new item is read-only, has quality BAD, retry count 0 and update rate -1. DataType and
        /// ItemValue start as null, TimeStamp as DateTime.MinValue and LoopNum as 0 until a caller
        /// sets them.
        /// </summary>
        public clsNBSOPCItem(string Name)
        {
            msName = "";
            mbWriteable = false;
            miUpdateRate = -1;
            miQuality = OPCQuality.BAD;
            miRetryCount = 0;

            // The name has no setter, so it cannot change after construction; the loop class uses
            // it as the dictionary key.
            msName = Name;
        }


        public string Name
        {
            get
            {
                return msName;
            }
        }

        public int LoopNum
        {
            get
            {
                return miLoopNum;
            }

            set
            {
                miLoopNum = value;
            }
        }

        public bool Writeable
        {
            get
            {
                return mbWriteable;
            }
            set
            {
                mbWriteable = value;
            }
        }

        public Type DataType
        {
            get
            {
                return msDataType;
            }
            set
            {
                msDataType = value;
            }
        }

        public int UpdateRate
        {
            get
            {
                return miUpdateRate;
            }
            set
            {
                miUpdateRate = value;
            }
        }

        public object ItemValue
        {
            get
            {
                return moValue;
            }
            set
            {
                moValue = value;
            }
        }

        public OPCQuality Quality
        {
            get
            {
                return miQuality;
            }
            set
            {
                miQuality = value;
            }
        }

        public DateTime TimeStamp
        {
            get
            {
                return mdTimeStamp;
            }
            set
            {
                mdTimeStamp = value;
            }
        }

        public int RetryCount
        {
            get
            {
                return miRetryCount;
            }
            set
            {
                miRetryCount = value;
            }
        }


    }
}
