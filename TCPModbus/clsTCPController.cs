/*
 * Describes one device reached over TCP: its name, numeric ID, host address and port, three
 * device-level data items, and its loops keyed by loop name. Loops are added and fetched by name,
 * or found by number with a scan. The name and ID are fixed at construction, while the host and
 * port are set afterwards through their properties.
 */
using System.Collections.Generic;
using TCPModbus;
using Microsoft.VisualBasic.CompilerServices;

namespace TCPModbus
{
    public class clsTCPController
    {

        string msName ;
        int miDevID ;

        /// <summary>
        /// Keyed by loop name only, so loop numbers are not checked for uniqueness and two loops
        /// may share one.
        /// </summary>
        Dictionary<string, clsQUAVOVEXLoop> moOPCLoops;

        clsNBSOPCItem moUnitInfo;
           
        clsNBSOPCItem moOITLocked;

        clsNBSOPCItem moNumOfLoops;

        int miTCPPort ;
        string msIPAddr ;

        public clsTCPController(string Name, int ID)
        {

            msName = "";
            miDevID = -1;

            moOPCLoops = null;
            // A port of -1 and an empty address stand for settings that have not yet been given.
            miTCPPort = -1;
            msIPAddr = "";


            msName = Name;
            miDevID = ID;
            moOPCLoops = new Dictionary<string, clsQUAVOVEXLoop>();



            // There are three device-level items: Unit Information is a read-only string, Num Of
            // Loops is a read-only short, and Lock is a writable bool. None of them is given a
            // loop number, so each keeps LoopNum 0.
            moUnitInfo = new clsNBSOPCItem("Unit Information");
            moUnitInfo.Writeable = false;
            moUnitInfo.DataType = typeof(string);

            //"Num Of Loops"
            moNumOfLoops = new clsNBSOPCItem("Num Of Loops");
            moNumOfLoops.Writeable = false;
            moNumOfLoops.DataType = typeof(short);

            //"Lock"
            moOITLocked = new clsNBSOPCItem("Lock");
            moOITLocked.Writeable = true;
            moOITLocked.DataType = typeof(bool);

        }

        /// <summary>
        /// If a loop with this name already exists, the call is ignored and the loop keeps its old
        /// number. To renumber, fetch the loop with GetLoopByName and set its LoopNum.
        /// </summary>
        public void AddOPCLoop(string LpName, int LpNum)
        {
            if (!moOPCLoops.ContainsKey(LpName))
            {
                clsQUAVOVEXLoop loop = new clsQUAVOVEXLoop(LpName, LpNum);
                moOPCLoops.Add(LpName, loop);
            }
          
        }

        public void RemoveLoop(string LpName)
        {
            if (moOPCLoops.ContainsKey(LpName))
            {
                moOPCLoops.Remove(LpName);
            }
          
        }

        public clsQUAVOVEXLoop GetLoopByName(string LpName)
        {
            if (moOPCLoops.ContainsKey(LpName))
            {
                return moOPCLoops[LpName];
            }
            else
            {
                return null;
            }

        }
        /// <summary>
        /// Scans every loop and returns the first one the dictionary enumeration reaches whose
        /// number matches, or null if none does. If two loops share a number, which one is returned
        /// depends on enumeration order.
        /// </summary>
        public clsQUAVOVEXLoop GetLoopByNumber(int LpNum)
        {
            foreach(string sLpName in moOPCLoops.Keys)
            {
                if(moOPCLoops[sLpName].LoopNum == LpNum)
                {
                    return moOPCLoops[sLpName];
                }
            }

            return null;
        }

        /// <summary>
        /// Returns the controller's own dictionary, so adding or removing through it changes this
        /// controller's loops directly.
        /// </summary>
        public Dictionary<string, clsQUAVOVEXLoop> Loops
        {
            get
            {
                return moOPCLoops;
            }
        }

        public string ControllerName
        {
            get
            {
                return msName;
            }
        }

        public int ControllerID
        {
            get
            {
                return miDevID;
            }
        }

        public clsNBSOPCItem UnitInfo
        {
            get
            {
                return moUnitInfo;
            }
        }


        public clsNBSOPCItem OITLocked
        {
            get
            {
                return moOITLocked;
            }
        }


        public clsNBSOPCItem NUMOFLOOPS
        {
            get
            {
                return moNumOfLoops;
            }
        }

        public int TCPPort
        {
            get
            {
                return miTCPPort;
            }
            set
            {
                miTCPPort = value;
            }
        }

        public string IPAddress
        {
            get
            {
                return msIPAddr;
            }
            set
            {
                msIPAddr = value;
            }
        }
    }
}
