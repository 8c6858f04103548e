/*
 * Holds one row of a function-block program as plain settable properties with no behaviour. The
 * key and recipe ids are decimal, while the optional loop ids, inputs and value are nullable so
 * they can stay unset.
 */
namespace DbSetup
{
    /// <summary>
    /// One element of a function-block program: its loops, parameters, position, inputs, value and script text.
    /// </summary>
    public class Program
    {
        public decimal RecordID { get; set; }
        public decimal ProgramID { get; set; }
        public string ProgramViewName { get; set; }
        public string Element { get; set; }
        public decimal? LoopID1 { get; set; }
        public decimal? LoopID2 { get; set; }
        public string Param1 { get; set; }
        public string Param2 { get; set; }
        /// <summary>
        /// Nothing here checks the two coordinate pairs against each other, so X1 may be larger
        /// than X2.
        /// </summary>
        public int X1 { get; set; }
        public int Y1 { get; set; }
        public int X2 { get; set; }
        public int Y2 { get; set; }
        public int? Input1 { get; set; }
        public int? Input2 { get; set; }
        public int? Input3 { get; set; }
        public int? Input4 { get; set; }
        public bool Active { get; set; }
        public float? Value { get; set; }
        public string ProgramText { get; set; }
        public string Comments { get; set; }
        public string ErrorText { get; set; }
        public decimal RecipeID { get; set; }
    }
}
