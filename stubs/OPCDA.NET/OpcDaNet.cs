// Stand-in for the commercial OPC DA wrapper (namespaces OPCDA.NET, OPCDA and OPC) that BCDataLogger and
// SelLoops call: only the members they use, written from those callers. There is no COM and no network here:
// one simulated OPC DA server, ProgID "NBS.R320TCP.1", runs in-process on this machine and serves the simulated
// plant (stubs/Plant). Items are the plant's ids ("BF_1.Temp.PV"); reads give the plant's values with their quality
// and timestamp, writes go to the plant. Another ProgID, or a computer other than this one, fails as a server that
// is not there does. The server's ProgID is named in NBSServerList.txt, which ships beside the programs.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using OPC;
using OPCDA;
using SimulatedPlant;

namespace OPC
{
    /// <summary>HRESULT codes the stand-in returns (values of the COM and OPC DA specifications).</summary>
    public static class HRESULTS
    {
        public const int S_OK = 0;
        public const int S_FALSE = 1;
        public const int E_FAIL = unchecked((int)0x80004005);
        public const int REGDB_E_CLASSNOTREG = unchecked((int)0x80040154);
        public const int RPC_S_SERVER_UNAVAILABLE = unchecked((int)0x800706BA);
        public const int OPC_E_INVALIDHANDLE = unchecked((int)0xC0040001);
        public const int OPC_E_BADTYPE = unchecked((int)0xC0040004);
        public const int OPC_E_BADRIGHTS = unchecked((int)0xC0040006);
        public const int OPC_E_UNKNOWNITEMID = unchecked((int)0xC0040007);

        public static bool Failed(int hr)
        {
            return hr < 0;
        }
    }

    /// <summary>Lists the OPC DA servers of a computer: this machine has the simulated server only.</summary>
    public class OpcServerBrowser
    {
        private readonly string host;

        public OpcServerBrowser() : this("")
        {
        }

        public OpcServerBrowser(string host)
        {
            this.host = host;
        }

        public void GetServerList(out string[] progIds)
        {
            if (!OPCDA.NET.OpcServer.IsThisMachine(host))
                throw new InvalidOperationException("The computer " + host + " cannot be reached.");
            progIds = new[] { OPCDA.NET.OpcServer.SimulatedProgId };
        }
    }

    namespace Common
    {
        public static class ComApi
        {
            /// <summary>The computers of the network that can be browsed: this one.</summary>
            public static string[] EnumComputers()
            {
                return new[] { Environment.MachineName };
            }
        }
    }
}

namespace OPCDA
{
    public enum OPCDATASOURCE
    {
        OPC_DS_CACHE = 1,
        OPC_DS_DEVICE = 2
    }

    public class SERVERSTATUS
    {
        public DateTime StartTime;
        public DateTime CurrentTime;
        public string VendorInfo;
    }
}

namespace OPCDA.NET
{
    public class OPCItemDef
    {
        public string AccessPath { get; set; }
        public string ItemID { get; set; }
        public bool Active { get; set; }
        public int HandleClient { get; set; }
    }

    public class OPCItemResult
    {
        public int Error { get; set; }
        public int HandleServer { get; set; }
    }

    public class OPCItemState
    {
        public int HandleClient { get; set; }
        public int Error { get; set; }
        public object DataValue { get; set; }
        public short Quality { get; set; }
        public DateTime TimeStampNet { get; set; }
    }

    /// <summary>A connection to an OPC DA server.</summary>
    public class OpcServer
    {
        public const string SimulatedProgId = "NBS.R320TCP.1";
        private readonly List<OpcGroup> groups = new List<OpcGroup>();
        private bool connected;
        private DateTime startTime;

        internal static bool IsThisMachine(string host)
        {
            return string.IsNullOrEmpty(host) || host == "." || host == "127.0.0.1"
                || string.Equals(host, "localhost", StringComparison.OrdinalIgnoreCase)
                || string.Equals(host, Environment.MachineName, StringComparison.OrdinalIgnoreCase);
        }

        public int Connect(string progId)
        {
            return Connect("", progId);
        }

        public int Connect(string machine, string progId)
        {
            if (!IsThisMachine(machine))
                return HRESULTS.RPC_S_SERVER_UNAVAILABLE;
            if (!string.Equals(progId, SimulatedProgId, StringComparison.OrdinalIgnoreCase))
                return HRESULTS.REGDB_E_CLASSNOTREG;
            connected = true;
            startTime = DateTime.Now;
            return HRESULTS.S_OK;
        }

        public void Disconnect()
        {
            groups.Clear();
            connected = false;
        }

        public int GetStatus(out SERVERSTATUS status)
        {
            status = null;
            if (!connected)
                return HRESULTS.E_FAIL;
            status = new SERVERSTATUS { StartTime = startTime, CurrentTime = DateTime.Now, VendorInfo = "Simulated plant" };
            return HRESULTS.S_OK;
        }

        public OpcGroup AddGroup(string name, bool active, int requestedUpdateRate, int clientHandle, out int error)
        {
            if (!connected)
            {
                error = HRESULTS.E_FAIL;
                return null;
            }
            var group = new OpcGroup(name, active, requestedUpdateRate, clientHandle);
            groups.Add(group);
            error = HRESULTS.S_OK;
            return group;
        }

        public int RemoveGroup(OpcGroup group, bool force)
        {
            return groups.Remove(group) ? HRESULTS.S_OK : HRESULTS.OPC_E_INVALIDHANDLE;
        }

        internal bool Connected { get { return connected; } }
    }

    /// <summary>A group of items on the server, addressed by the server handles AddItems gives out.</summary>
    public class OpcGroup
    {
        private readonly Dictionary<int, OPCItemDef> items = new Dictionary<int, OPCItemDef>();
        private int nextHandle = 1;
        private int nextWriteId = 1;

        internal OpcGroup(string name, bool active, int updateRate, int clientHandle)
        {
            Name = name;
            Active = active;
            UpdateRate = updateRate;
            ClientHandle = clientHandle;
        }

        public string Name { get; private set; }
        public bool Active { get; set; }
        public int UpdateRate { get; private set; }
        public int ClientHandle { get; private set; }
        public bool Advised { get; private set; }

        /// <summary>Adds the items that the plant holds; one result a definition, in the same order.</summary>
        public int AddItems(OPCItemDef[] definitions, out OPCItemResult[] results)
        {
            results = new OPCItemResult[definitions.Length];
            int hr = HRESULTS.S_OK;
            for (int i = 0; i < definitions.Length; i++)
            {
                results[i] = new OPCItemResult();
                if (definitions[i] == null || definitions[i].ItemID == null || Plant.Find(definitions[i].ItemID) == null)
                {
                    results[i].Error = HRESULTS.OPC_E_UNKNOWNITEMID;
                    hr = HRESULTS.S_FALSE;
                    continue;
                }
                results[i].HandleServer = nextHandle++;
                items[results[i].HandleServer] = definitions[i];
            }
            return hr;
        }

        public int RemoveItems(int[] serverHandles, out int[] errors)
        {
            errors = serverHandles.Select(h => items.Remove(h) ? HRESULTS.S_OK : HRESULTS.OPC_E_INVALIDHANDLE).ToArray();
            return errors.Any(e => e != HRESULTS.S_OK) ? HRESULTS.S_FALSE : HRESULTS.S_OK;
        }

        /// <summary>Registers the caller for data changes; the callers read the values with Read.</summary>
        public int AdviseIOPCDataCallback()
        {
            Advised = true;
            return HRESULTS.S_OK;
        }

        /// <summary>Reads the items' values from the plant. From the cache, an inactive group or item is out of service.</summary>
        public int Read(OPCDATASOURCE source, int[] serverHandles, out OPCItemState[] states)
        {
            states = new OPCItemState[serverHandles.Length];
            int hr = HRESULTS.S_OK;
            for (int i = 0; i < serverHandles.Length; i++)
            {
                states[i] = new OPCItemState();
                OPCItemDef def;
                if (!items.TryGetValue(serverHandles[i], out def))
                {
                    states[i].Error = HRESULTS.OPC_E_INVALIDHANDLE;
                    hr = HRESULTS.S_FALSE;
                    continue;
                }
                states[i].HandleClient = def.HandleClient;
                TCPModbus.clsNBSOPCItem item = Plant.Find(def.ItemID);
                states[i].DataValue = item.ItemValue;
                states[i].TimeStampNet = item.TimeStamp;
                states[i].Quality = source == OPCDATASOURCE.OPC_DS_CACHE && !(Active && def.Active)
                    ? (short)TCPModbus.clsNBSOPCItem.OPCQuality.OUT_OF_SERVICE : (short)item.Quality;
            }
            return hr;
        }

        public int Write(int[] serverHandles, object[] values, out int[] errors)
        {
            int writeId;
            return Write(serverHandles, values, serverHandles.Length, out writeId, out errors);
        }

        /// <summary>Writes the first count values to the plant; writeId numbers the write.</summary>
        public int Write(int[] serverHandles, object[] values, int count, out int writeId, out int[] errors)
        {
            writeId = nextWriteId++;
            errors = new int[count];
            for (int i = 0; i < count; i++)
            {
                OPCItemDef def;
                TCPModbus.clsNBSOPCItem item = items.TryGetValue(serverHandles[i], out def) ? Plant.Find(def.ItemID) : null;
                if (item == null)
                    errors[i] = HRESULTS.OPC_E_INVALIDHANDLE;
                else if (!item.Writeable)
                    errors[i] = HRESULTS.OPC_E_BADRIGHTS;
                else
                {
                    try
                    {
                        Plant.Write(def.ItemID, values[i]);
                    }
                    catch (Exception)
                    {
                        errors[i] = HRESULTS.OPC_E_BADTYPE;
                    }
                }
            }
            return errors.Any(e => e != HRESULTS.S_OK) ? HRESULTS.S_FALSE : HRESULTS.S_OK;
        }
    }

    /// <summary>The server's address space as tree nodes: a branch a folder, a leaf an item.</summary>
    public class BrowseTree
    {
        private const int ImageCount = 32;
        private readonly OpcServer server;
        private readonly Dictionary<TreeNode, string> ids = new Dictionary<TreeNode, string>();
        private readonly HashSet<TreeNode> leaves = new HashSet<TreeNode>();

        public BrowseTree(OpcServer server)
        {
            this.server = server;
            ImageList = new ImageList();
            // The callers set image indices up to 28 on their own nodes; the images are blank placeholders.
            for (int i = 0; i < ImageCount; i++)
                ImageList.Images.Add(new Bitmap(16, 16));
        }

        public ImageList ImageList { get; private set; }

        /// <summary>The top-level nodes, filled by CreateTree.</summary>
        public TreeNode[] Root { get; private set; }

        public int CreateTree()
        {
            if (server == null || !server.Connected)
                return HRESULTS.E_FAIL;
            ids.Clear();
            leaves.Clear();
            Root = Branch("");
            return HRESULTS.S_OK;
        }

        private TreeNode[] Branch(string folder)
        {
            var nodes = new List<TreeNode>();
            foreach (string id in Plant.Children(folder))
            {
                var node = new TreeNode(id.Substring(id.LastIndexOf('.') + 1));
                ids[node] = id;
                if (Plant.IsFolder(id))
                    node.Nodes.AddRange(Branch(id));
                else
                    leaves.Add(node);
                nodes.Add(node);
            }
            return nodes.ToArray();
        }

        public bool isItem(TreeNode node)
        {
            return node != null && leaves.Contains(node);
        }

        /// <summary>The item id of a node of this tree; "" for any other node.</summary>
        public string ItemName(TreeNode node)
        {
            string id;
            return node != null && ids.TryGetValue(node, out id) ? id : "";
        }
    }
}
