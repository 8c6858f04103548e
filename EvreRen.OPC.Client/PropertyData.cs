/*
 * Holds one property's ID, value and result text; ToString joins them with spaces.
 */
namespace EvreRen.OPC.Client
{
    public struct PropertyData
    {
        public PropertyID ID;
        public object Value;
        public string Result;

        public override string ToString()
        {
            return string.Format("{0} {1} {2} ", ID, Value, Result);
        }
    }
}
