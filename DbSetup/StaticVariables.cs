/*
 * Carries one row of sixteen optional float slots tied to an element id, as plain properties with
 * no logic. Each slot is independent, and nothing here checks RecordID or ElementID.
 */
namespace DbSetup
{
    /// <summary>
    /// Sixteen nullable static values kept for one program element, where null means not set.
    /// </summary>
    public class StaticVariables
    {
        public decimal RecordID { get; set; }
        public decimal ElementID { get; set; }
        /// <summary>
        /// Each slot is nullable so a slot never set stays distinct from a stored zero.
        /// </summary>
        public float? Static1 { get; set; }
        public float? Static2 { get; set; }
        public float? Static3 { get; set; }
        public float? Static4 { get; set; }
        public float? Static5 { get; set; }
        public float? Static6 { get; set; }
        public float? Static7 { get; set; }
        public float? Static8 { get; set; }
        public float? Static9 { get; set; }
        public float? Static10 { get; set; }
        public float? Static11 { get; set; }
        public float? Static12 { get; set; }
        public float? Static13 { get; set; }
        public float? Static14 { get; set; }
        public float? Static15 { get; set; }
        public float? Static16 { get; set; }
    }
}
