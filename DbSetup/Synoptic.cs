/*
 * Holds one synoptic-view element as plain settable properties with no behaviour. The optional
 * loop id and display limits are nullable, and the position is two coordinate pairs.
 */
namespace DbSetup
{
    /// <summary>
    /// One element of a synoptic view: what it shows, where and how.
    /// </summary>
    public class Synoptic
    {
        public decimal RecordID { get; set; }
        public decimal SynopticID { get; set; }
        public string SynopticViewName { get; set; }
        public string Element { get; set; }
        public decimal? LoopID { get; set; }
        public string Param { get; set; }
        public string Format { get; set; }
        public int X1 { get; set; }
        public int Y1 { get; set; }
        public int X2 { get; set; }
        public int Y2 { get; set; }
        /// <summary>
        /// Nothing here requires DisplayHigh to exceed DisplayLow, and either may be null.
        /// </summary>
        public float? DisplayHigh { get; set; }
        public float? DisplayLow { get; set; }
        public string Color { get; set; }
        public string UserName { get; set; }
        public decimal RecipeID { get; set; }
    }
}
