// Stand-in for an OPC UA server (the devices are not to be had here): an in-process server that
// serves the simulated plant (stubs/Plant) as Objects/<Unit>/<Loop>/<item> (a controller of its own OPC UA
// layout as Objects/<Unit>/Loop<N>/<item>), with node ids "ns=2;s=/Root/<Unit>/<Loop>/<item>". It answers
// only at its endpoint urls (opc.tcp on localhost / 127.0.0.1), keeps each value read or written as a
// history sample, and gives a loop's PV and SP an EngineeringUnits property when the loop's Units item
// holds a unit.
using System;
using System.Collections.Generic;
using System.Linq;
using SimulatedPlant;
using TCPModbus;

namespace Opc.Ua.Simulation
{
    public static class SimulatedServer
    {
        private const string Root = "/Root/";
        private const string PolicyPrefix = "http://opcfoundation.org/UA/SecurityPolicy#";
        private const int MaxSamples = 10000;
        private static readonly Dictionary<string, List<DataValue>> history = new Dictionary<string, List<DataValue>>();
        private static readonly string[] policies = { "Basic128Rsa15", "Basic256", "Basic256Sha256", "Aes128_Sha256_RsaOaep", "Aes256_Sha256_RsaPss" };

        /// <summary>The urls the server answers at; the host may be localhost or 127.0.0.1.</summary>
        public static IList<string> EndpointUrls { get; } = new List<string> { "opc.tcp://localhost:4840" };

        /// <summary>A node of the address space: a folder of the plant (Object) or an item or property (Variable).</summary>
        internal class PlantNode
        {
            public NodeId NodeId;
            public string Name;
            public NodeClass NodeClass;
            public string ItemId;      // the plant's item or folder id
            public string UnitsOf;     // for an EngineeringUnits property: the id of the loop's Units item
        }

        internal static EndpointDescriptionCollection GetEndpoints(Uri url)
        {
            Connect(url);
            var server = new ApplicationDescription { ApplicationName = new LocalizedText("Simulated plant (OPC UA stand-in)"), ApplicationType = ApplicationType.Server };
            server.DiscoveryUrls.Add(url.ToString());
            var endpoints = new EndpointDescriptionCollection { new EndpointDescription { EndpointUrl = url.ToString(), SecurityMode = MessageSecurityMode.None, SecurityPolicyUri = PolicyPrefix + "None", Server = server } };
            foreach (var mode in new[] { MessageSecurityMode.Sign, MessageSecurityMode.SignAndEncrypt })
                endpoints.AddRange(policies.Select(p => new EndpointDescription { EndpointUrl = url.ToString(), SecurityMode = mode, SecurityPolicyUri = PolicyPrefix + p, Server = server }));
            return endpoints;
        }

        /// <summary>Throws as a failed connection does when no endpoint of the server has this url.</summary>
        internal static void Connect(Uri url)
        {
            bool Same(Uri endpoint) =>
                endpoint.Scheme == url.Scheme && endpoint.Port == url.Port && endpoint.AbsolutePath.TrimEnd('/') == url.AbsolutePath.TrimEnd('/') &&
                IsLocal(endpoint.Host) && IsLocal(url.Host);
            if (!EndpointUrls.Any(e => Same(new Uri(e))))
                throw new ServiceResultException(StatusCodes.BadNotConnected, $"BadNotConnected: no OPC UA server answers at '{url}'.");
        }

        internal static PlantNode Find(NodeId nodeId)
        {
            if (nodeId.NamespaceIndex == 0 && nodeId.Identifier is uint id && (id == 84 || id == 85))
                return new PlantNode { NodeId = nodeId, Name = id == 84 ? "Root" : "Objects", NodeClass = NodeClass.Object, ItemId = id == 84 ? null : "" };
            if (nodeId.NamespaceIndex != 2 || !(nodeId.Identifier is string path) || !path.StartsWith(Root, StringComparison.Ordinal))
                return null;
            var itemId = path.Substring(Root.Length).Replace('/', '.');
            int dot = itemId.LastIndexOf('.');
            var name = itemId.Substring(dot + 1);
            if (Plant.IsFolder(itemId))
                return new PlantNode { NodeId = nodeId, Name = name, NodeClass = NodeClass.Object, ItemId = itemId };
            if (Plant.Find(itemId) != null)
                return new PlantNode { NodeId = nodeId, Name = name, NodeClass = NodeClass.Variable, ItemId = itemId };
            if (name == "EngineeringUnits" && dot > 0 && UnitsOf(itemId.Substring(0, dot)) is string units)
                return new PlantNode { NodeId = nodeId, Name = name, NodeClass = NodeClass.Variable, UnitsOf = units };
            return null;
        }

        internal static ReferenceDescriptionCollection Browse(NodeId nodeId)
        {
            var node = Find(nodeId) ?? throw new ServiceResultException(StatusCodes.BadNodeIdUnknown);
            var children = new ReferenceDescriptionCollection();
            // The root folder lists only the Objects folder here, while the root of a UA server
            // also organizes the Types and Views folders.
            if (node.ItemId == null)
                children.Add(Reference(ObjectIds.ObjectsFolder, "Objects", NodeClass.Object, 0));
            else if (node.NodeClass == NodeClass.Object)
                foreach (var child in Plant.Children(node.ItemId))
                {
                    var name = child.Substring(child.LastIndexOf('.') + 1);
                    children.Add(Reference(PlantNodeId(child), name, Plant.IsFolder(child) ? NodeClass.Object : NodeClass.Variable, 2));
                }
            else if (node.UnitsOf == null && UnitsOf(node.ItemId) != null)
                children.Add(Reference(PlantNodeId(node.ItemId + ".EngineeringUnits"), "EngineeringUnits", NodeClass.Variable, 0));
            return children;
        }

        internal static DataValue Read(NodeId nodeId, uint attributeId)
        {
            var now = DateTime.UtcNow;
            var node = nodeId == null ? null : Find(nodeId);
            if (node == null)
                return new DataValue { StatusCode = StatusCodes.BadNodeIdUnknown, ServerTimestamp = now };
            switch (attributeId)
            {
                case Attributes.Description:
                    return new DataValue { Value = new LocalizedText(node.ItemId ?? node.Name), ServerTimestamp = now };
                case Attributes.AccessLevel:
                    if (node.NodeClass != NodeClass.Variable)
                        break;
                    return new DataValue { Value = (byte)(node.UnitsOf == null && Plant.Find(node.ItemId).Writeable ? 3 : 1), ServerTimestamp = now };
                case Attributes.Value:
                    if (node.NodeClass != NodeClass.Variable)
                        break;
                    if (node.UnitsOf != null)
                        return new DataValue { Value = new EUInformation { DisplayName = new LocalizedText(Convert.ToString(Plant.Find(node.UnitsOf).ItemValue)) }, SourceTimestamp = now, ServerTimestamp = now };
                    var item = Plant.Find(node.ItemId);
                    var value = new DataValue { Value = item.ItemValue, StatusCode = Status(item.Quality), SourceTimestamp = item.TimeStamp.ToUniversalTime(), ServerTimestamp = now };
                    Record(node.ItemId, value);
                    return value;
            }

            // Only the Description, AccessLevel and Value attributes are answered, so NodeClass,
            // BrowseName and DisplayName give BadAttributeIdInvalid here. A UA server has these
            // attributes on every node.
            return new DataValue { StatusCode = StatusCodes.BadAttributeIdInvalid, ServerTimestamp = now };
        }

        internal static StatusCode Write(NodeId nodeId, uint attributeId, object value)
        {
            var node = nodeId == null ? null : Find(nodeId);
            if (node == null)
                return StatusCodes.BadNodeIdUnknown;
            if (attributeId != Attributes.Value || node.NodeClass != NodeClass.Variable)
                return StatusCodes.BadAttributeIdInvalid;
            if (node.UnitsOf != null || !Plant.Write(node.ItemId, value))
                return StatusCodes.BadNotWritable;
            var item = Plant.Find(node.ItemId);
            Record(node.ItemId, new DataValue { Value = item.ItemValue, StatusCode = Status(item.Quality), SourceTimestamp = item.TimeStamp.ToUniversalTime(), ServerTimestamp = DateTime.UtcNow });
            return StatusCodes.Good;
        }

        /// <summary>The samples kept for a node between the bounds (DateTime.MinValue leaves a bound open), oldest first.</summary>
        internal static HistoryReadResult HistoryReadRaw(NodeId nodeId, ReadRawModifiedDetails details)
        {
            var node = Find(nodeId);
            if (node == null || node.NodeClass != NodeClass.Variable || node.UnitsOf != null)
                return new HistoryReadResult { StatusCode = StatusCodes.BadNodeIdUnknown };
            var data = new HistoryData();
            lock (history)
                if (history.TryGetValue(node.ItemId, out var samples))
                    data.DataValues.AddRange(samples.Where(s =>
                        (details.StartTime == DateTime.MinValue || s.SourceTimestamp >= details.StartTime.ToUniversalTime()) &&
                        (details.EndTime == DateTime.MinValue || s.SourceTimestamp <= details.EndTime.ToUniversalTime())));
            // Samples past NumValuesPerNode are dropped and no ContinuationPoint is returned. A UA
            // server hands one back so the client can read the rest. IsReadModified and
            // ReturnBounds are not looked at either.
            if (details.NumValuesPerNode > 0 && data.DataValues.Count > details.NumValuesPerNode)
                data.DataValues.RemoveRange((int)details.NumValuesPerNode, data.DataValues.Count - (int)details.NumValuesPerNode);
            return new HistoryReadResult { StatusCode = StatusCodes.Good, HistoryData = new ExtensionObject(data) };
        }

        private static void Record(string itemId, DataValue value)
        {
            lock (history)
            {
                if (!history.TryGetValue(itemId, out var samples))
                    history[itemId] = samples = new List<DataValue>();
                var last = samples.LastOrDefault();
                if (last != null && last.SourceTimestamp == value.SourceTimestamp && Equals(last.Value, value.Value))
                    return;
                samples.Add(value);
                if (samples.Count > MaxSamples)
                    samples.RemoveAt(0);
            }
        }

        /// <summary>The id of the Units item of the loop that holds a PV or SP item, when it holds a unit.</summary>
        private static string UnitsOf(string itemId)
        {
            int dot = itemId.LastIndexOf('.');
            if (dot < 0 || !(itemId.EndsWith(".PV") || itemId.EndsWith(".SP")))
                return null;
            var units = itemId.Substring(0, dot) + ".Units";
            return string.IsNullOrEmpty(Convert.ToString(Plant.Find(units)?.ItemValue)) ? null : units;
        }

        private static StatusCode Status(clsNBSOPCItem.OPCQuality quality) =>
            quality == clsNBSOPCItem.OPCQuality.GOOD || quality == clsNBSOPCItem.OPCQuality.LOCAL_OVERRIDE ? StatusCodes.Good
            : ((int)quality & 0xC0) == 0x40 ? StatusCodes.Uncertain : StatusCodes.Bad;

        private static NodeId PlantNodeId(string itemId) => new NodeId(Root + itemId.Replace('.', '/'), 2);

        private static ReferenceDescription Reference(NodeId id, string name, NodeClass nodeClass, ushort browseNamespace) =>
            new ReferenceDescription { NodeId = id, BrowseName = new QualifiedName(name, browseNamespace), DisplayName = new LocalizedText(name), NodeClass = nodeClass };

        private static bool IsLocal(string host) => host == "localhost" || host == "127.0.0.1";
    }
}
