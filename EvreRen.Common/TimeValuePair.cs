/*
 * Holds one value with its time stamp, the item type of history lists; both properties stay
 * settable.
 */
namespace EvreRen.Common
{
    public class TimeValuePair
    {
        public TimeValuePair(System.DateTime timeStamp, double value)
        {
            TimeStamp = timeStamp;
            Value = value;
        }

        public System.DateTime TimeStamp { get; set; }

        public double Value { get; set; }
    }
}
