// Stand-in for the bioreactor controllers behind the OPC servers (devices, not to be had here): a plain
// simulated plant shared by the OPC server stand-ins (stubs/Opc.Ua, stubs/TitaniumAS, stubs/OPCDA.NET,
// stubs/XmlDaServer). The plant is described by TCPModbusOPC.xml, read with TCPModbus's own clsCfgRdr into
// controllers, loops and clsNBSOPCItems; items take writes and report them back with good quality and a
// timestamp, and each loop's PV follows its SP.
using System;
using System.Collections.Generic;
using System.Linq;
using TCPModbus;

namespace SimulatedPlant
{
    public static class Plant
    {
        private static readonly object Sync = new object();
        private static Dictionary<string, clsNBSOPCItem> items;
        private static List<clsTCPController> controllers;
        private static DateTime lastStep;

        /// <summary>Controllers of the plant, as TCPModbus's reader gives them.</summary>
        public static IList<clsTCPController> Controllers { get { Load(); return controllers; } }

        /// <summary>Every item id, DA style: "Unit.Loop.PV", "Unit.Lock".</summary>
        public static IList<string> ItemIds { get { Load(); lock (Sync) return items.Keys.ToList(); } }

        /// <summary>Reads the plant description again and starts from fresh values.</summary>
        public static void Reload()
        {
            var reader = new clsCfgRdr("TCPModbusOPC.xml");
            reader.ReadCfgFile();
            var all = new Dictionary<string, clsNBSOPCItem>(StringComparer.OrdinalIgnoreCase);
            foreach (clsTCPController ctrl in reader.TCPControllers.Values)
            {
                string unit = ctrl.ControllerName;
                Add(all, unit + ".Lock", ctrl.OITLocked, false);
                all[unit + ".OITLocked"] = ctrl.OITLocked;
                Add(all, unit + ".Unit Information", ctrl.UnitInfo, unit);
                Add(all, unit + ".Num Of Loops", ctrl.NUMOFLOOPS, (short)ctrl.Loops.Count);
                foreach (string name in new[] { "Name", "UnitName" })
                    Add(all, unit + "." + name, new clsNBSOPCItem(name), unit);
                foreach (string name in new[] { "CtrlVer", "SoftVer", "SoftwareVersion", "OSVersion" })
                    Add(all, unit + "." + name, new clsNBSOPCItem(name), "1.0");
                foreach (string name in new[] { "Type", "VesselType" })
                    Add(all, unit + "." + name, new clsNBSOPCItem(name), "Simulated");
                Add(all, unit + ".VesselSize", new clsNBSOPCItem("VesselSize"), 5.0);
                // A controller on the OPC UA port (4840) serves its loops in its own layout: folders Loop<N> named by
                // an AliasName item, with ControlMode, ControlModeEnum and Primary1 for Mode, CtrlMode and Primary.
                bool ua = ctrl.TCPPort == 4840;
                foreach (clsQUAVOVEXLoop loop in ctrl.Loops.Values)
                {
                    string folder = unit + "." + (ua ? "Loop" + loop.LoopNum : loop.LoopName) + ".";
                    foreach (clsNBSOPCItem item in loop.OPCItems.Values)
                        Add(all, folder + item.Name, item, Initial(item));
                    if (!ua)
                        continue;
                    Add(all, folder + "AliasName", new clsNBSOPCItem("AliasName"), loop.LoopName);
                    all[folder + "ControlMode"] = loop.GetOPCItem("Mode");
                    all[folder + "ControlModeEnum"] = loop.GetOPCItem("CtrlMode");
                    all[folder + "Primary1"] = loop.GetOPCItem("Primary");
                }
            }
            lock (Sync)
            {
                items = all;
                controllers = reader.TCPControllers.Values.ToList();
                lastStep = DateTime.Now;
            }
        }

        /// <summary>The item of a DA id ("Unit.Loop.PV") or a UA path ("Objects/Unit/Loop/PV"); Nothing if none.</summary>
        public static clsNBSOPCItem Find(string itemId)
        {
            Load();
            lock (Sync)
            {
                Step();
                items.TryGetValue(Normalize(itemId), out clsNBSOPCItem item);
                return item;
            }
        }

        /// <summary>Writes a value to a writeable item; false when there is no such item or it is read-only.</summary>
        public static bool Write(string itemId, object value)
        {
            clsNBSOPCItem item = Find(itemId);
            if (item == null || !item.Writeable)
                return false;
            lock (Sync)
            {
                item.ItemValue = item.DataType == null || value == null ? value : Convert.ChangeType(value, item.DataType);
                item.TimeStamp = DateTime.Now;
            }
            return true;
        }

        /// <summary>Ids (DA style) of the children of a folder: "" gives the units, "Unit" its loops and items.</summary>
        public static IList<string> Children(string folder)
        {
            Load();
            string prefix = folder.Length == 0 ? "" : Normalize(folder) + ".";
            lock (Sync)
                return items.Keys.Where(k => k.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
                    .Select(k => prefix + k.Substring(prefix.Length).Split('.')[0])
                    .Distinct(StringComparer.OrdinalIgnoreCase).ToList();
        }

        public static bool IsFolder(string itemId)
        {
            Load();
            string prefix = Normalize(itemId) + ".";
            lock (Sync)
                return items.Keys.Any(k => k.StartsWith(prefix, StringComparison.OrdinalIgnoreCase));
        }

        private static string Normalize(string itemId)
        {
            string id = itemId.Trim();
            if (id.StartsWith("Objects/", StringComparison.OrdinalIgnoreCase))
                id = id.Substring(8);
            return id.Replace('/', '.');
        }

        private static void Load()
        {
            if (items == null)
                Reload();
        }

        private static void Add(Dictionary<string, clsNBSOPCItem> all, string id, clsNBSOPCItem item, object value)
        {
            item.ItemValue = value;
            item.Quality = clsNBSOPCItem.OPCQuality.GOOD;
            item.TimeStamp = DateTime.Now;
            all[id] = item;
        }

        private static object Initial(clsNBSOPCItem item)
        {
            if (item.Name == "Mode") return "Auto";
            if (item.Name == "Units") return "";
            if (item.Name == "SPHighLim") return 100.0;
            if (item.DataType == typeof(bool)) return false;
            if (item.DataType == typeof(short)) return (short)1;
            return 0.0;
        }

        /// <summary>Moves each loop's PV towards its SP (time constant 20 s) and totals its output.</summary>
        private static void Step()
        {
            double dt = (DateTime.Now - lastStep).TotalSeconds;
            if (dt < 0.5)
                return;
            lastStep = DateTime.Now;
            double k = 1 - Math.Exp(-dt / 20.0);
            foreach (clsTCPController ctrl in controllers)
                foreach (clsQUAVOVEXLoop loop in ctrl.Loops.Values)
                {
                    clsNBSOPCItem pv = loop.GetOPCItem("PV"), sp = loop.GetOPCItem("SP"), ou = loop.GetOPCItem("OU");
                    double error = Convert.ToDouble(sp.ItemValue) - Convert.ToDouble(pv.ItemValue);
                    pv.ItemValue = Convert.ToDouble(pv.ItemValue) + error * k;
                    ou.ItemValue = Math.Max(0.0, Math.Min(100.0, Math.Abs(error)));
                    clsNBSOPCItem total = loop.GetOPCItem("Total");
                    total.ItemValue = Convert.ToDouble(total.ItemValue) + Convert.ToDouble(ou.ItemValue) * dt / 60.0;
                    pv.TimeStamp = ou.TimeStamp = total.TimeStamp = lastStep;
                }
        }
    }
}
