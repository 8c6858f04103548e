/*
 * Describes one control loop: its decimal LoopID, user, loop and alias names, the recipe and
 * optional equipment it belongs to, an initial setpoint, and OPC server tag strings whose names
 * line up with the DataLog readings (SP, PV, output, mode, units, tuning terms, totalizer,
 * limits). InActive, LoopShutdownable and LoopShutdown are separate boolean flags. Every property
 * is a plain get and set with no validation.
 */
namespace DbSetup
{
    #region Loops
    /// <summary>
    /// Summary description for Loops.
    /// </summary>
    public class Loops
    {
        /// <summary>
        /// Same decimal type as DataLog.LoopID, so logged rows can be matched to this loop by
        /// value.
        /// </summary>
        private decimal loopID;
        private string userName;
        private string loopName;
        private string aliasName;
        /// <summary>
        /// float?, so null means no initial setpoint was given; it is independent of the
        /// OPCServerTagSP string.
        /// </summary>
        private float? initialSetpoint;
        /// <summary>
        /// decimal? here while Equipment.EquipmentID is a plain decimal, so a loop can hold no
        /// equipment reference at all.
        /// </summary>
        private decimal? equipmentID;
        /// <summary>
        /// The tag members are plain strings; nothing here checks them for null, emptiness or
        /// format.
        /// </summary>
        private string opcServerTagSP;
        private string opcServerTagPV;
        private string opcServerTagOut;
        private string opcServerTagMode;
        private string opcServerTagUnits;
        /// <summary>
        /// Not nullable, so a loop whose recipe was never set reads RecipeID 0.
        /// </summary>
        private decimal recipeID;
        /// <summary>
        /// Backs InActive (capital A) and defaults to false.
        /// </summary>
        private bool inactive;
        private string opcServerTagProp;
        private string opcServerTagIntegral;
        private string opcServerTagDerivative;
        private string opcServerTagDeadBand;
        /// <summary>
        /// A string here, while DataLog stores ControlMode as float?.
        /// </summary>
        private string opcServerTagControlMode;
        private string opcServerTagTotalizer;
        private string opcServerTagSPL;
        private string opcServerTagSPH;
        /// <summary>
        /// Strings here, unlike the float? members with the same names in DataLog.
        /// </summary>
        private string unused1;
        private string unused2;
        private string unused3;
        private string unused4;
        private string unused5;

        public decimal LoopID
        {
            get
            {
                return loopID;
            }
            set
            {
                loopID = value;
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
        public string LoopName
        {
            get
            {
                return loopName;
            }
            set
            {
                loopName = value;
            }
        }

        public string AliasName
        {
            get
            {
                return aliasName;
            }
            set
            {
                aliasName = value;
            }
        }

        public decimal? EquipmentID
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
        public float? InitialSetpoint
        {
            get
            {
                return initialSetpoint;
            }
            set
            {
                initialSetpoint = value;
            }
        }
        public string OPCServerTagSP
        {
            get
            {
                return opcServerTagSP;
            }
            set
            {
                opcServerTagSP = value;
            }
        }
        public string OPCServerTagPV
        {
            get
            {
                return opcServerTagPV;
            }
            set
            {
                opcServerTagPV = value;
            }
        }
        /// <summary>
        /// The property names use upper-case suffixes OUT, MODE and UNITS while the fields are
        /// opcServerTagOut, opcServerTagMode and opcServerTagUnits; code that maps by property name
        /// must use the property spelling.
        /// </summary>
        public string OPCServerTagOUT
        {
            get
            {
                return opcServerTagOut;
            }
            set
            {
                opcServerTagOut = value;
            }
        }
        public string OPCServerTagMODE
        {
            get
            {
                return opcServerTagMode;
            }
            set
            {
                opcServerTagMode = value;
            }
        }
        public string OPCServerTagUNITS
        {
            get
            {
                return opcServerTagUnits;
            }
            set
            {
                opcServerTagUnits = value;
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

        public bool InActive
        {
            get
            {
                return inactive;
            }
            set
            {
                inactive = value;
            }
        }
        /// <summary>
        /// LoopShutdownable and LoopShutdown are auto-properties tied neither to each other nor to
        /// InActive; setting LoopShutdown true does not require LoopShutdownable.
        /// </summary>
        public bool LoopShutdownable
        { get; set;
        }
        public bool LoopShutdown
        { get; set;
        }

        public string OPCServerTagProp
        {
            get
            {
                return opcServerTagProp;
            }
            set
            {
                opcServerTagProp = value;
            }
        }
        public string OPCServerTagIntegral
        {
            get
            {
                return opcServerTagIntegral;
            }
            set
            {
                opcServerTagIntegral = value;
            }
        }
        /// <summary>
        /// Spelled with Opc in mixed case, unlike the neighbouring OPCServerTag properties, so
        /// name-based mapping must use this exact spelling.
        /// </summary>
        public string OpcServerTagDerivative
        {
            get
            {
                return opcServerTagDerivative;
            }
            set
            {
                opcServerTagDerivative = value;
            }
        }
        public string OPCServerTagDeadBand
        {
            get
            {
                return opcServerTagDeadBand;
            }
            set
            {
                opcServerTagDeadBand = value;
            }
        }
        public string OPCServerTagControlMode
        {
            get
            {
                return opcServerTagControlMode;
            }
            set
            {
                opcServerTagControlMode = value;
            }
        }
        public string OPCServerTagTotalizer
        {
            get
            {
                return opcServerTagTotalizer;
            }
            set
            {
                opcServerTagTotalizer = value;
            }
        }
        public string OPCServerTagSPL
        {
            get
            {
                return opcServerTagSPL;
            }
            set
            {
                opcServerTagSPL = value;
            }
        }
        public string OPCServerTagSPH
        {
            get
            {
                return opcServerTagSPH;
            }
            set
            {
                opcServerTagSPH = value;
            }
        }
        public string Unused1
        {
            get
            {
                return unused1;
            }
            set
            {
                unused1 = value;
            }
        }
        public string Unused2
        {
            get
            {
                return unused2;
            }
            set
            {
                unused2 = value;
            }
        }
        public string Unused3
        {
            get
            {
                return unused3;
            }
            set
            {
                unused3 = value;
            }
        }
        public string Unused4
        {
            get
            {
                return unused4;
            }
            set
            {
                unused4 = value;
            }
        }
        public string Unused5
        {
            get
            {
                return unused5;
            }
            set
            {
                unused5 = value;
            }
        }
    }
    #endregion
}
