/*
 * Represents one control loop as a set of named data items, identified by a loop name and a loop
 * number. The constructor builds a standard set of fifteen items. Callers then look items up by
 * name, or add and remove extra ones, through the dictionary the loop keeps. The loop number can
 * be changed after construction, but the new number is not copied to the items.
 */
using System.Collections.Generic;
using Microsoft.VisualBasic.CompilerServices;
using TCPModbus;

namespace TCPModbus
{
    public class clsQUAVOVEXLoop
    {
        private string msLpName;
        private int miLpNum;
        private float mfPV;
        private float mfSP;
        private float mfOU;
        private float mdPumpTot;
        private float mfPGain;
        private float mfIGain;
        private float mfDGain;
        private float mfDeadBand;
        private string msMode;
        private int miMdNm;
        private string msUnits ;
        private bool mbShutDn ;
        public clsQUAVOVEXLoop(string LpName, int LpNum)
        {
            msLpName = "";

            msLpName = LpName;
            miLpNum = LpNum;

            // Items are keyed by Name using the default case-sensitive comparer. Add throws on a
            // duplicate key, so every name added below must stay distinct.
            moOPCItems = new Dictionary<string, clsNBSOPCItem>();
            clsNBSOPCItem oItem;

            //PV
            oItem = new clsNBSOPCItem("PV");
            // Only PV, SP, OU and Mode are given the loop number. The other eleven items keep the
            // default LoopNum of 0.
            oItem.LoopNum = LpNum;
            oItem.Writeable = false;
            oItem.DataType = typeof(double);
            moOPCItems.Add(oItem.Name, oItem);


            //SP
            oItem = new clsNBSOPCItem("SP");
            oItem.LoopNum = LpNum;
            // Ten of the fifteen items are writable: SP, CtrlMode, Shutdown, PGain, IGain, DGain,
            // DeadBand, SPLowLim, SPHighLim and Primary. PV, OU, Mode, Units and Total are
            // read-only.
            oItem.Writeable = true;
            oItem.DataType = typeof(double);
            moOPCItems.Add(oItem.Name, oItem);


            //OU
            oItem = new clsNBSOPCItem("OU");
            oItem.LoopNum = LpNum;
            oItem.Writeable = false;
            oItem.DataType = typeof(double);
            moOPCItems.Add(oItem.Name, oItem);


            //Mode
            oItem = new clsNBSOPCItem("Mode");
            oItem.LoopNum = LpNum;
            oItem.Writeable = false;
            oItem.DataType = typeof(string);
            moOPCItems.Add(oItem.Name, oItem);

            //Mode Number
            oItem = new clsNBSOPCItem("CtrlMode");
            oItem.Writeable = true;
            // Mode holds text, while CtrlMode holds the mode as a short number.
            oItem.DataType = typeof(short);
            moOPCItems.Add(oItem.Name, oItem);

            //Units
            oItem = new clsNBSOPCItem("Units");
            oItem.Writeable = false;
            oItem.DataType = typeof(string);
            moOPCItems.Add(oItem.Name, oItem);

            //Total
            oItem = new clsNBSOPCItem("Total");
            oItem.Writeable = false;
            oItem.DataType = typeof(double);
            moOPCItems.Add(oItem.Name, oItem);

            //Shutdown
            oItem = new clsNBSOPCItem("Shutdown");
            oItem.Writeable = true;
            oItem.DataType = typeof(bool);
            moOPCItems.Add(oItem.Name, oItem);

            //PGain
            oItem = new clsNBSOPCItem("PGain");
            oItem.Writeable = true;
            oItem.DataType = typeof(double);
            moOPCItems.Add(oItem.Name, oItem);

            //IGain
            oItem = new clsNBSOPCItem("IGain");
            oItem.Writeable = true;
            oItem.DataType = typeof(double);
            moOPCItems.Add(oItem.Name, oItem);

            //DGain
            oItem = new clsNBSOPCItem("DGain");
            oItem.Writeable = true;
            oItem.DataType = typeof(double);
            moOPCItems.Add(oItem.Name, oItem);

            //DeadBand
            oItem = new clsNBSOPCItem("DeadBand");
            oItem.Writeable = true;
            oItem.DataType = typeof(double);
            moOPCItems.Add(oItem.Name, oItem);

            //SPLowLim
            oItem = new clsNBSOPCItem("SPLowLim");
            oItem.Writeable = true;
            oItem.DataType = typeof(double);
            moOPCItems.Add(oItem.Name, oItem);

            //SPHighLim
            oItem = new clsNBSOPCItem("SPHighLim");
            oItem.Writeable = true;
            oItem.DataType = typeof(double);
            moOPCItems.Add(oItem.Name, oItem);

            //Primary
            oItem = new clsNBSOPCItem("Primary");
            oItem.Writeable = true;
            oItem.DataType = typeof(bool);
            moOPCItems.Add(oItem.Name, oItem);
        }

        private Dictionary<string, clsNBSOPCItem> moOPCItems;

        /// <summary>
        /// Returns the loop's own dictionary, so changes a caller makes to it change this loop's
        /// items directly.
        /// </summary>
        public Dictionary<string, clsNBSOPCItem> OPCItems
        {
            get { return moOPCItems; }
        }

        /// <summary>
        /// If the name already exists, nothing happens and the existing item is kept. A new item
        /// gets the item defaults: read-only, no DataType and update rate -1.
        /// </summary>
        public void AddOPCItem(string Name)
        {
            if (!moOPCItems.ContainsKey(Name))
            {
                clsNBSOPCItem oItem = new clsNBSOPCItem(Name);
                moOPCItems.Add(Name, oItem);
            }
        }

        /// <summary>
        /// Removing a name that is not present does nothing.
        /// </summary>
        public void RemoveOPCItem(string Name)
        {
            if (moOPCItems.ContainsKey(Name))
            {
                moOPCItems.Remove(Name);
            }
        }

        /// <summary>
        /// Returns null for an unknown name, and the match is case-sensitive.
        /// </summary>
        public clsNBSOPCItem GetOPCItem(string Name)
        {
            if (moOPCItems.ContainsKey(Name))
            {
                return moOPCItems[Name];
            }
            else
            {
                return null;
            }        
        }


        public string LoopName
        {
            get
            {
                return msLpName;
            }
        }

        /// <summary>
        /// Changing the number affects neither the items nor the controller's dictionary, which is
        /// keyed by name. GetLoopByNumber still finds the loop because it reads this property.
        /// </summary>
        public int LoopNum
        {
            get
            {
                return miLpNum;
            }
            set
            {
                miLpNum = value;
            }
        }
    }
}
