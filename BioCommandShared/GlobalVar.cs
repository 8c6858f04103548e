using System.Globalization;

namespace GlobalVariables
{
    /// <summary>Values the whole program shares: which program runs, its culture and the signed-in user.</summary>
    public class GlobalVar
    {
        /// <summary>The kinds of BioCommand program.</summary>
        public enum Type
        {
            BatchReporting
        }

        public Type BioCommandType { get; set; }
        public CultureInfo SysCulture { get; set; } = CultureInfo.CurrentCulture;
        public string UserName { get; set; }
    }
}
