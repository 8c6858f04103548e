namespace DbSetup
{
    /// <summary>
    /// One user and the access level the user has.
    /// </summary>
    public class Security
    {
        public decimal SecurityID { get; set; }
        public string UserName { get; set; }
        public string AccessLevel { get; set; }
        public decimal RecipeID { get; set; }
    }
}
