/*
 * Builds a table of TCP controllers from an XML file and serves it by device ID. ReadCfgFile walks
 * the file's start elements in document order and tracks which section it is in. It passes each
 * item element's key and value to ProcessXmlAttr, which creates controllers, sets their host and
 * port, and adds or renumbers their loops. The fields Section, CtrlName and DevID carry state from
 * one item to the next, so what an item does depends on the items before it. ReadCfgFile must run
 * before TCPControllers or GetTCPController return anything.
 */
using System;
using Microsoft.VisualBasic.CompilerServices;
using TCPModbus.My;
using System.IO;
using System.Xml;
using TCPModbus;
using Microsoft.VisualBasic;
using System.Collections.Generic;

namespace TCPModbus
{
    public class clsCfgRdr
	{

        string msTCPCfgFile = "";
        /// <summary>
        /// Maps device ID to controller. ReadCfgFile replaces it with a new empty dictionary on
        /// every call, so a dictionary obtained from TCPControllers before a re-read still holds
        /// the old table.
        /// </summary>
        Dictionary<int, clsTCPController> moTCPControllers;
        public clsCfgRdr(string CfgFile)
        {
            //creates and instance of a configuration reader object
            Section = "";
            CtrlName = "";
            DevID = -1;

            msTCPCfgFile = CfgFile;
            moTCPControllers = new Dictionary<int, clsTCPController>();
        }

        public string TCPCfgFile
        {
            get
            {
                return msTCPCfgFile;
            }
        }


        /// <summary>
        /// Returns null rather than throwing when no controller has this ID.
        /// </summary>
        public clsTCPController GetTCPController(int DevID)
        {
            if(moTCPControllers.ContainsKey(DevID))
            {
                return moTCPControllers[DevID];
            }
            else
            {
                return null;
            }
        }


        public Dictionary<int, clsTCPController> TCPControllers
        {
            get
            {
                return moTCPControllers;
            }
        }

        
        /// <summary>
        /// Parsing state that ReadCfgFile and ProcessXmlAttr share. Section is the current section
        /// name, and CtrlName is the value of the latest DeviceName item. DevID is the ID of the
        /// controller that later HostName, TCPPort and loop items apply to, or -1 when there is
        /// none.
        /// </summary>
        string Section;
        string CtrlName;
        int DevID;
        public void ReadCfgFile()
        {
            //read the configuration file
            XmlTextReader oReader;
            StreamReader objTxtReader;
            bool bContinue = false;

            string sAttName;
            string sAttVal;
            string sXmlGroup = "";
            string sXmlKey = "";
            string sXmlVal = "";

            moTCPControllers = new Dictionary<int, clsTCPController>();

            // The path is built from the application directory and a fixed file name.
            string sFile = MyProject.Application.Info.DirectoryPath + "\\" + "TCPModbusOPC.xml";

            // If the file does not exist, the method returns with an empty controller table and
            // raises no error.
            if(Operators.CompareString(sFile, "" , false) != 0 && System.IO.File.Exists(sFile))
            {
                objTxtReader = new StreamReader(sFile);
                oReader = new XmlTextReader(objTxtReader.BaseStream);

                do
                {
                    try
                    {
                        // Read returns false at the end of the document, which ends the loop. Any
                        // exception is caught and also ends the loop, so a malformed file leaves
                        // the controllers that were parsed before the error.
                        bContinue = oReader.Read();
                        if(bContinue)
                        {
                            try
                            {
                                if(oReader.IsStartElement())
                                {
                                    // Every name comparison here passes false to CompareString,
                                    // which is a binary comparison, so "item", "key" and the
                                    // section names must match case exactly.
                                    sXmlGroup = oReader.LocalName;

                                    if(Operators.CompareString(sXmlGroup, "TCP_DEVICE" , false) == 0)
                                    {
                                        Section = "TCP_DEVICE";
                                        // Clearing DevID stops items of the new device from being
                                        // applied to the previous controller before a DeviceID
                                        // item is seen.
                                        DevID = -1;
                                    }
                                    else if(Operators.CompareString(sXmlGroup, "LOOPS" , false) == 0)
                                    {
                                        // DevID is left unchanged, so loops attach to the
                                        // controller from the most recent TCP_DEVICE section.
                                        Section = "LOOPS";
                                    }
                                    else if(Operators.CompareString(sXmlGroup, "item" , false) == 0)
                                    {
                                        //read through the attributes to get the Key and Value Details
                                        if(oReader.HasAttributes)
                                        {

                                            //Read Details from Attributes
                                            for(int i = 0, loopTo = oReader.AttributeCount - 1; i <= loopTo; i++)
                                            {

                                                // Only the attributes named key and value are
                                                // captured; any other attribute is read and ignored.
                                                oReader.MoveToAttribute(i);
                                                sAttName = oReader.Name;
                                                sAttVal = oReader.Value;

                                                if(Operators.CompareString(sAttName, "key" , false) == 0)
                                                {
                                                    sXmlKey = sAttVal;
                                                }
                                                else if(Operators.CompareString(sAttName, "value" , false) == 0)
                                                {
                                                    sXmlVal = sAttVal;
                                                }

                                            }

                                            // Items that are not inside a TCP_DEVICE or LOOPS
                                            // section are skipped.
                                            if(Operators.CompareString(Section, "TCP_DEVICE", false) == 0 | 
                                                Operators.CompareString(Section, "LOOPS" , false) == 0)
                                            {
                                                ProcessXmlAttr(Section, sXmlKey, sXmlVal);
                                            }

                                        } //if oReader.HasAttributes
                                    }
                                    else
                                    {
                                        // Any other element ends the current section, so items
                                        // that follow it are ignored until the next TCP_DEVICE or
                                        // LOOPS element.
                                        Section = "";
                                    }

                                } //if oReader.IsStartElement()


                            }
                            catch(Exception exc)
                            {

                                //stop on error
						
                                bContinue = false;
                            }
                        }

                    }
                    catch(Exception exc)
                    {

                        //stop on error
                        bContinue = false;
                    }

                }
                while(bContinue);


                // This line runs both after a normal end of file and after a caught error.
                objTxtReader.Close();
                objTxtReader.Dispose();

            }

        }

        /// <summary>
        /// Applies one key/value item to the current controller, so key order within a device
        /// matters. For example, take the sequence DeviceName=A, DeviceID=2, HostName=h,
        /// TCPPort=502. It creates controller 2 named A, sets DevID to 2, and then sets the host
        /// and the port. If HostName came before DeviceID it would be dropped, because DevID is
        /// still -1 at that point.
        /// </summary>
        private void ProcessXmlAttr(string Grp, string Key, string Val)
        {
            //process single attribute from the xml data file
            if(Operators.CompareString(Grp, "TCP_DEVICE", false) == 0)
            {

                if(Operators.CompareString(Key, "DeviceName", false) == 0)
                {
                    CtrlName = Val;
                    // A new name resets DevID, so host and port items cannot reach a controller
                    // until its DeviceID item arrives.
                    DevID = -1;
                }

                // A controller is created only for a numeric ID that is not yet in the table. If
                // the ID repeats an earlier device, DevID stays -1 and that device's HostName,
                // TCPPort and loop items are skipped.
                if(Operators.CompareString(Key, "DeviceID", false) == 0 && Information.IsNumeric(Val) && 
                    (!moTCPControllers.ContainsKey(Conversions.ToInteger(Val))))
                {
                    clsTCPController oCtrl = new clsTCPController(CtrlName, Conversions.ToInteger(Val));
                    moTCPControllers.Add(Conversions.ToInteger(Val), oCtrl);
                    DevID = Conversions.ToInteger(Val);

                }

                // The check DevID > 0 means a device whose ID is 0 or negative never gets a host,
                // a port or loops.
                if(Operators.CompareString(Key, "HostName", false) == 0 & DevID > 0)
                {
                    try
                    {
                        moTCPControllers[DevID].IPAddress = Val;
                    }
                    catch(Exception exc)
                    {

                    }
                }

                if(Operators.CompareString(Key, "TCPPort", false) == 0 & DevID > 0)
                {
                    try
                    {
                        // A port that does not convert to an integer throws here; the error is
                        // swallowed and the port keeps its default of -1.
                        moTCPControllers[DevID].TCPPort = Conversions.ToInteger(Val);
                    }
                    catch (Exception exc)
                    {

                    }
                }

            }
            else if(Operators.CompareString(Grp, "LOOPS", false) == 0 & DevID > 0)
            {
                // In LOOPS, each item's key is the loop number and its value is the loop name. A
                // known name is renumbered and an unknown name is added. A key that does not
                // convert to an integer throws, so that loop is neither added nor renumbered.
                try
                {
                    //First try to get Loop by Name
                    clsQUAVOVEXLoop oLoop = moTCPControllers[DevID].GetLoopByName(Val);
                    if(oLoop == null)
                    {
                        //If loop is null - add the new Loop
                        moTCPControllers[DevID].AddOPCLoop(Val, Conversions.ToInteger(Key));
                    }
                    else
                    {
                        //If loop is not null - set the new LoopNum
                        oLoop.LoopNum = Conversions.ToInteger(Key);
                    }
                }
                catch(Exception exc)
                {

                }


            }

        }




    }


}
