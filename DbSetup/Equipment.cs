/*
 * Carries one equipment record: its IDs and names, an OPC server name, an optional connection
 * number, the recipe it belongs to, and lock and version fields. Some members use backing fields
 * and some are auto-properties, but all are plain get and set with no validation.
 */
using System;


namespace DbSetup
{
    #region Equipment
    
    /// <summary>
    /// Summary description for Equipment.
    /// </summary>
    public class Equipment
    {
        #region "Private variables"
        private decimal equipmentID;
        private string userName;
        private string description;
        /// <summary>
        /// Int32?, so null means no connection number was set, unlike the non-nullable decimal IDs,
        /// which read 0 when unset.
        /// </summary>
        private Int32? connectionID;
        private string equipmentName;
        private string opcServerName;
        private decimal recipeID;
        #endregion
        #region "Public Properties"
        /// <summary>
        /// DeviceLockable and Locked are independent booleans: setting Locked does not check
        /// DeviceLockable, and the string Lock below is separate from both.
        /// </summary>
        public bool DeviceLockable { get; set; }
        public bool Locked { get; set; }
        public decimal EquipmentID
        {
            get
            {
                return equipmentID;
            }
            set
            {
                equipmentID = value;
            }
        }

        /// <summary>
        /// EquipmentName and Name are two separate strings; setting one does not change the other.
        /// </summary>
        public string EquipmentName
        {
            get
            {
                return equipmentName;
            }
            set
            {
                equipmentName = value;
            }
        }
        /// <summary>
        /// CtrlVer and SoftVer are free strings that nothing here parses or compares.
        /// </summary>
        public string CtrlVer
        { get; set; }
        public string Name
        { get; set; }
        public string Type
        { get; set; }
        public string Lock
        { get; set; }
        public string SoftVer
        { get; set; }
        public string Description
        {
            get
            {
                return description;
            }
            set
            {
                description = value;
            }
        }

        public Int32? ConnectionID
        {
            get
            {
                return connectionID;
            }
            set
            {
                connectionID = value;
            }
        }
        public string UserName
        {
            get
            {
                return userName;
            }
            set
            {
                userName = value;
            }
        }

        public string OPCServerName
        {
            get
            {
                return opcServerName;
            }
            set
            {
                opcServerName = value;
            }
        }

        public decimal RecipeID
        {
            get
            {
                return recipeID;
            }
            set
            {
                recipeID = value;
            }
        }

        #endregion
    }
    #endregion
}
