using System;

namespace DbSetup
{
    /// <summary>
    /// One batch of the recipe database: its name, recipe, logging interval, owner and folder.
    /// </summary>
    public class Batch
    {
        public decimal BatchID { get; set; }
        public string BatchName { get; set; }
        public string Description { get; set; }
        public decimal RecipeID { get; set; }
        public int? DataLogInterval { get; set; }
        public string Owner { get; set; }
        public DateTime DateTime { get; set; }
        public bool DisplayDecimalHours { get; set; }
        public decimal FolderID { get; set; }
    }
}
