using System;

namespace DbSetup
{
    /// <summary>
    /// One recipe: its name, owner, date and folder, and whether a batch uses it.
    /// </summary>
    public class Recipe
    {
        public decimal RecipeID { get; set; }
        public string RecipeName { get; set; }
        public string Description { get; set; }
        public bool UsedInBatch { get; set; }
        public string Owner { get; set; }
        public DateTime DateTime { get; set; }
        public decimal FolderID { get; set; }
    }
}
