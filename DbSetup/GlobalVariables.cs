/*
 * Holds one row of sixteen nullable float globals, Global1 to Global16, under a decimal RecordID,
 * as auto-properties with no logic.
 */
namespace DbSetup
{
    #region Global Variables

    /// <summary>
    /// Summary description for GlobalVariables.
    /// </summary>
    public class GlobalVariables
    {
        public decimal RecordID { get; set; }
        /// <summary>
        /// Each starts as null, so an unset global is distinct from one set to 0.
        /// </summary>
        public float? Global1 { get; set; }
        public float? Global2 { get; set; }
        public float? Global3 { get; set; }
        public float? Global4 { get; set; }
        public float? Global5 { get; set; }
        public float? Global6 { get; set; }
        public float? Global7 { get; set; }
        public float? Global8 { get; set; }
        public float? Global9 { get; set; }
        public float? Global10 { get; set; }
        public float? Global11 { get; set; }
        public float? Global12 { get; set; }
        public float? Global13 { get; set; }
        public float? Global14 { get; set; }
        public float? Global15 { get; set; }
        public float? Global16 { get; set; }
    }
    #endregion
}
