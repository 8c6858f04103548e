namespace DbSetup
{
    /// <summary>
    /// The program, synoptic, trend and alarm views that belong to a batch or recipe.
    /// </summary>
    public class BatchView
    {
        public decimal BatchViewID { get; set; }
        public decimal? ProgramID { get; set; }
        public decimal? SynopticID { get; set; }
        public decimal? TrendID { get; set; }
        public decimal? AlarmID { get; set; }
        public decimal RecipeID { get; set; }
    }
}
