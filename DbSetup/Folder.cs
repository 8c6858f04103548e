namespace DbSetup
{
    /// <summary>
    /// One folder that holds recipes or batches.
    /// </summary>
    public class Folder
    {
        public decimal FolderID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public decimal? ParentFolderID { get; set; }
        public bool IsBatch { get; set; }
    }
}
