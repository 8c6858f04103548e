namespace EvreRen.OPC.Client
{
    /// <summary>
    ///     The static information of one server variable or branch, as a server publishes it in its
    ///     cache variable (gzip-compressed JSON list) and the clients keep it in their static information cache.
    /// </summary>
    public class CacheVariable
    {
        /// <summary>
        ///     Access rights of a cached variable
        /// </summary>
        public enum AccessRightsType
        {
            Unknown,
            Readable,
            Writeable,
            ReadWriteable
        }

        /// <summary>
        ///     Id of this entry; children name it as their <see cref="ParentId" />
        /// </summary>
        public int VariableId { get; set; }

        public int ParentId { get; set; }

        /// <summary>
        ///     The relative url, the key of the cache
        /// </summary>
        public string Path { get; set; }

        /// <summary>
        ///     The value type of a variable; null for a branch
        /// </summary>
        public string Type { get; set; }

        public AccessRightsType AccessRights { get; set; }

        public string Description { get; set; }

        public double? MinEU { get; set; }

        public double? MaxEU { get; set; }

        public int? FractionalDigits { get; set; }

        /// <summary>
        ///     Information bit field: 1 logging, 2 overview, 4 no quantity conversion
        /// </summary>
        public int? Info { get; set; }

        public string EU { get; set; }

        public string Quantity { get; set; }

        /// <summary>
        ///     The enumeration strings of an enumerated variable
        /// </summary>
        public string[] EUInfo { get; set; }
    }
}
