// Stand-in for an OPC XML-DA server (the controllers behind one are not to be had here): OPC XML-DA 1.0 over
// SOAP 1.1/HTTP on 127.0.0.1, for EvreRen.OPC.Client's two XML-DA clients (ClientXMLDABase's ASMX proxy and ClientXMLDANEWBase's
// WCF contract). It serves the simulated plant (stubs/Plant) in its own process: item ids are the plant's
// ("BF_1.Temp.PV"), units and loops are branches. It answers GetStatus, Browse, GetProperties, Read, Write,
// Subscribe, SubscriptionPolledRefresh and SubscriptionCancel; message bodies are read and written with
// XmlSerializer over EvreRen.OPC.Client's ServiceReference1 types, which have the XML shapes both clients send and read.
//
//   mono XmlDaServer.exe [--port 8090] [--parent PID]
//
// Any path on the port answers (e.g. http://127.0.0.1:8090/). It stops on SIGTERM (start.sh stop) or when the
// parent process (--parent, else the one that started it) ends.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using ServiceReference1;
using SimulatedPlant;
using TCPModbus;

namespace XmlDaServerStandIn
{
    static class Program
    {
        const string Ns = "http://opcfoundation.org/webservices/XMLDA/1.0/";
        const string Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        static readonly DateTime Started = DateTime.Now;
        static readonly ConcurrentDictionary<Type, XmlSerializer> Serializers = new ConcurrentDictionary<Type, XmlSerializer>();
        static readonly ConcurrentDictionary<string, PlantSubscription> Subscriptions = new ConcurrentDictionary<string, PlantSubscription>();

        /// <summary>A server subscription: its items and the value and quality last sent of each.</summary>
        class PlantSubscription
        {
            public string[] Names;
            public readonly Dictionary<string, object> Sent = new Dictionary<string, object>();
        }

        static int Main(string[] args)
        {
            int port = 8090, parent = 0;
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--port") port = int.Parse(args[++i]);
                else if (args[i] == "--parent") parent = int.Parse(args[++i]);
            }
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Prefixes.Add("http://localhost:" + port + "/");
            listener.Start();
            if (parent == 0) parent = ParentPid();
            Start(() => { while (kill(parent, 0) == 0 || Marshal.GetLastWin32Error() == 1) Thread.Sleep(1000); Environment.Exit(0); });
            Console.WriteLine("OPC XML-DA server stand-in listening on http://127.0.0.1:" + port + "/");
            while (true)
            {
                var context = listener.GetContext();
                Start(() =>
                {
                    try { Serve(context); }
                    catch (Exception e) { Console.WriteLine("request ended: " + e.Message); }
                });
            }
        }

        static void Start(ThreadStart body) { new Thread(body) { IsBackground = true }.Start(); }

        // kill(pid, 0) asks the kernel of this process's own pid namespace, which the mounted /proc may not show.
        [DllImport("libc", SetLastError = true)]
        static extern int kill(int pid, int signal);

        static int ParentPid()
        {
            string stat = File.ReadAllText("/proc/self/stat");
            return int.Parse(stat.Substring(stat.LastIndexOf(')') + 2).Split(' ')[1]);
        }

        static XmlSerializer Serializer(Type type) => Serializers.GetOrAdd(type, t => new XmlSerializer(t));

        /// <summary>Reads the operation's body element from the SOAP envelope and sends back its response, or a SOAP fault.</summary>
        static void Serve(HttpListenerContext context)
        {
            var received = DateTime.Now;
            byte[] reply;
            try
            {
                object response;
                using (var reader = XmlReader.Create(context.Request.InputStream))
                {
                    reader.ReadToFollowing("Body", Soap);
                    reader.Read();
                    reader.MoveToContent();
                    var type = reader.NodeType == XmlNodeType.Element && reader.NamespaceURI == Ns ? typeof(GetStatus).Assembly.GetType("ServiceReference1." + reader.LocalName) : null;
                    if (type == null)
                        throw new InvalidOperationException("No such XML-DA operation: " + reader.Name);
                    response = Answer(Serializer(type).Deserialize(reader), received);
                }
                reply = Envelope(w => Serializer(response.GetType()).Serialize(w, response));
            }
            catch (Exception e)
            {
                context.Response.StatusCode = 500;
                reply = Envelope(w =>
                {
                    w.WriteStartElement("soap", "Fault", Soap);
                    w.WriteElementString("faultcode", "soap:Server");
                    w.WriteElementString("faultstring", e.Message);
                    w.WriteEndElement();
                });
            }
            context.Response.ContentType = "text/xml; charset=utf-8";
            context.Response.ContentLength64 = reply.Length;
            context.Response.OutputStream.Write(reply, 0, reply.Length);
            context.Response.Close();
        }

        static byte[] Envelope(Action<XmlWriter> body)
        {
            var stream = new MemoryStream();
            using (var w = XmlWriter.Create(stream, new XmlWriterSettings { Encoding = new UTF8Encoding(false) }))
            {
                w.WriteStartElement("soap", "Envelope", Soap);
                w.WriteAttributeString("xmlns", "xsi", null, XmlSchema.InstanceNamespace);
                w.WriteAttributeString("xmlns", "xsd", null, XmlSchema.Namespace);
                w.WriteStartElement("soap", "Body", Soap);
                body(w);
                w.WriteEndElement();
                w.WriteEndElement();
            }
            return stream.ToArray();
        }

        static object Answer(object request, DateTime received)
        {
            var errors = new List<OPCError>();
            switch (request)
            {
                case GetStatus r:
                    return new GetStatusResponse
                    {
                        GetStatusResult = Reply(r.ClientRequestHandle, received),
                        Status = new ServerStatus
                        {
                            VendorInfo = "Simulated plant (OPC XML-DA server stand-in)", ProductVersion = "1.0", StartTime = Started, StatusInfo = "OK",
                            SupportedLocaleIDs = new[] { "en" }, SupportedInterfaceVersions = new[] { interfaceVersion.XML_DA_Version_1_0 }
                        }
                    };

                case Browse r:
                {
                    var name = r.ItemName ?? "";
                    var elements = new List<BrowseElement>();
                    if (name.Length > 0 && !Plant.IsFolder(name) && Plant.Find(name) == null)
                        Fail(errors, "E_UNKNOWNITEMNAME", name);
                    else
                        elements = Plant.Children(name)
                            .Select(id => new BrowseElement { Name = id.Substring(id.LastIndexOf('.') + 1), ItemName = id, ItemPath = "", HasChildren = Plant.IsFolder(id), IsItem = !Plant.IsFolder(id) })
                            .Where(e => r.BrowseFilter == browseFilter.all || (r.BrowseFilter == browseFilter.branch) == e.HasChildren).ToList();
                    // There is no continuation: elements past MaxElementsReturned are dropped and
                    // no ContinuationPoint is given, whereas an XML-DA server returns one to
                    // resume the browse. ElementNameFilter, VendorFilter and the request's
                    // property options are ignored here too.
                    var more = r.MaxElementsReturned > 0 && elements.Count > r.MaxElementsReturned;
                    return new BrowseResponse
                    {
                        Elements = (more ? elements.Take(r.MaxElementsReturned) : elements).ToArray(), MoreElements = more, Errors = errors.ToArray(),
                        BrowseResult = Reply(r.ClientRequestHandle, received)
                    };
                }

                case GetProperties r:
                {
                    // PropertyNames, ReturnAllProperties and ReturnPropertyValues are not
                    // consulted: every known item gets the same four properties, plus
                    // engineeringUnits for a PV or SP with a Units item, always with values.
                    var lists = (r.ItemIDs ?? new ItemIdentifier[0]).Select(id =>
                    {
                        var item = Plant.Find(id.ItemName ?? "");
                        if (item == null)
                            return new PropertyReplyList { ItemName = id.ItemName, ItemPath = id.ItemPath, ResultID = Fail(errors, "E_UNKNOWNITEMNAME", id.ItemName) };
                        var properties = new List<ItemProperty>
                        {
                            Property("value", "Item Value", item.ItemValue),
                            Property("quality", "Item Quality", Quality(item.Quality).ToString()),
                            Property("timestamp", "Item Timestamp", item.TimeStamp),
                            Property("accessRights", "Item Access Rights", item.Writeable ? "readWritable" : "readable")
                        };
                        var units = Convert.ToString(Plant.Find(id.ItemName.Substring(0, Math.Max(0, id.ItemName.LastIndexOf('.'))) + ".Units")?.ItemValue);
                        if (!string.IsNullOrEmpty(units) && (id.ItemName.EndsWith(".PV") || id.ItemName.EndsWith(".SP")))
                            properties.Add(Property("engineeringUnits", "EU Units", units));
                        return new PropertyReplyList { ItemName = id.ItemName, ItemPath = id.ItemPath, Properties = properties.ToArray() };
                    }).ToArray();
                    return new GetPropertiesResponse { PropertyLists = lists, Errors = errors.ToArray(), GetPropertiesResult = Reply(r.ClientRequestHandle, received) };
                }

                case Read r:
                {
                    // MaxAge is ignored; every read takes the plant's current value, as if MaxAge
                    // were zero.
                    var values = (r.ItemList?.Items ?? new ReadRequestItem[0]).Select(i => Value(i.ItemName, errors)).ToArray();
                    return new ReadResponse { RItemList = new ReplyItemList { Items = values }, Errors = errors.ToArray(), ReadResult = Reply(r.Options?.ClientRequestHandle, received) };
                }

                case Write r:
                {
                    var values = (r.ItemList?.Items ?? new ItemValue[0]).Select(i =>
                    {
                        var item = Plant.Find(i.ItemName ?? "");
                        XmlQualifiedName result = null;
                        if (item == null)
                            result = Fail(errors, "E_UNKNOWNITEMNAME", i.ItemName);
                        else if (!item.Writeable)
                            result = Fail(errors, "E_READONLY", i.ItemName);
                        else
                            try { Plant.Write(i.ItemName, i.Value); }
                            catch (Exception e) when (e is InvalidCastException || e is FormatException || e is OverflowException) { result = Fail(errors, "E_BADTYPE", i.ItemName); }
                        return result != null ? new ItemValue { ItemName = i.ItemName, ResultID = result }
                            : r.ReturnValuesOnReply ? Value(i.ItemName, errors) : new ItemValue { ItemName = i.ItemName };
                    }).ToArray();
                    return new WriteResponse { RItemList = new ReplyItemList { Items = values }, Errors = errors.ToArray(), WriteResult = Reply(r.Options?.ClientRequestHandle, received) };
                }

                case Subscribe r:
                {
                    // Deadband, per-item sampling rates, EnableBuffering and SubscriptionPingRate
                    // are not used. A subscription lives until cancelled, however long it goes
                    // unpolled, whereas an XML-DA server may drop it once the ping rate passes.
                    // The requested sampling rate is echoed back unrevised.
                    var subscription = new PlantSubscription { Names = (r.ItemList?.Items ?? new SubscribeRequestItem[0]).Select(i => i.ItemName).ToArray() };
                    var values = subscription.Names.Select(n => Value(n, errors)).ToArray();
                    if (r.ReturnValuesOnReply)
                        foreach (var value in values)
                            subscription.Sent[value.ItemName] = Key(value);
                    var handle = Guid.NewGuid().ToString("N");
                    Subscriptions[handle] = subscription;
                    return new SubscribeResponse
                    {
                        RItemList = new SubscribeReplyItemList
                        {
                            Items = values.Select(v => new SubscribeItemValue { ItemValue = r.ReturnValuesOnReply || v.ResultID != null ? v : new ItemValue { ItemName = v.ItemName } }).ToArray(),
                            RevisedSamplingRate = r.ItemList?.RequestedSamplingRate ?? 0, RevisedSamplingRateSpecified = r.ItemList?.RequestedSamplingRateSpecified == true
                        },
                        Errors = errors.ToArray(), ServerSubHandle = handle, SubscribeResult = Reply(r.Options?.ClientRequestHandle, received)
                    };
                }

                case SubscriptionPolledRefresh r:
                {
                    // Holds the reply until HoldTime, then waits at most WaitTime ms more for a change.
                    var hold = r.HoldTime - DateTime.Now;
                    if (hold > TimeSpan.Zero)
                        Thread.Sleep(hold < TimeSpan.FromMinutes(1) ? hold : TimeSpan.FromMinutes(1));
                    var handles = r.ServerSubHandles ?? new string[0];
                    var deadline = DateTime.Now.AddMilliseconds(Math.Max(0, Math.Min(r.WaitTime, 60000)));
                    SubscribePolledRefreshReplyItemList[] lists;
                    while (true)
                    {
                        // Values are sampled only when polled, so each item gives at most its
                        // latest value per reply and never the buffered intermediate samples an
                        // XML-DA server can return.
                        lists = handles.Where(Subscriptions.ContainsKey)
                            .Select(h => new SubscribePolledRefreshReplyItemList { SubscriptionHandle = h, Items = Changes(Subscriptions[h], r.ReturnAllItems, errors) }).ToArray();
                        if (lists.Any(l => l.Items.Length > 0) || DateTime.Now >= deadline)
                            break;
                        Thread.Sleep(100);
                    }
                    return new SubscriptionPolledRefreshResponse
                    {
                        InvalidServerSubHandles = handles.Where(h => !Subscriptions.ContainsKey(h)).ToArray(), RItemList = lists, Errors = errors.ToArray(),
                        SubscriptionPolledRefreshResult = Reply(r.Options?.ClientRequestHandle, received)
                    };
                }

                case SubscriptionCancel r:
                    if (!Subscriptions.TryRemove(r.ServerSubHandle ?? "", out _))
                        throw new InvalidOperationException("E_NOSUBSCRIPTION: no subscription '" + r.ServerSubHandle + "'");
                    return new SubscriptionCancelResponse { ClientRequestHandle = r.ClientRequestHandle };
            }
            throw new InvalidOperationException("No such XML-DA operation: " + request.GetType().Name);
        }

        /// <summary>
        /// RevisedLocaleID and ServerState are fixed at en and running, whatever the request asks
        /// for.
        /// </summary>
        static ReplyBase Reply(string clientRequestHandle, DateTime received) => new ReplyBase
        {
            ClientRequestHandle = clientRequestHandle, RcvTime = received, ReplyTime = DateTime.Now, RevisedLocaleID = "en", ServerState = serverState.running
        };

        /// <summary>The current value of a plant item, or its error.</summary>
        static ItemValue Value(string name, List<OPCError> errors)
        {
            var item = Plant.Find(name ?? "");
            if (item == null)
                return new ItemValue { ItemName = name, ResultID = Fail(errors, "E_UNKNOWNITEMNAME", name) };
            return new ItemValue { ItemName = name, Value = item.ItemValue, Quality = new OPCQuality { QualityField = Quality(item.Quality) }, Timestamp = item.TimeStamp, TimestampSpecified = true };
        }

        /// <summary>The items of a subscription whose value or quality changed since they were last sent (all of them when asked).</summary>
        static ItemValue[] Changes(PlantSubscription subscription, bool all, List<OPCError> errors)
        {
            lock (subscription)
            {
                var changed = new List<ItemValue>();
                foreach (var name in subscription.Names)
                {
                    var itemErrors = new List<OPCError>();
                    var value = Value(name, itemErrors);
                    if (all || !subscription.Sent.TryGetValue(name, out var sent) || !Equals(sent, Key(value)))
                    {
                        changed.Add(value);
                        errors.AddRange(itemErrors.Where(e => !errors.Any(x => x.ID == e.ID)));
                    }
                    subscription.Sent[name] = Key(value);
                }
                return changed.ToArray();
            }
        }

        static object Key(ItemValue value) => Tuple.Create(value.Value, value.ResultID?.Name ?? value.Quality.QualityField.ToString());

        static ItemProperty Property(string name, string description, object value) =>
            new ItemProperty { Name = new XmlQualifiedName(name, Ns), Description = description, Value = value };

        /// <summary>
        /// Only the good, uncertain and bad bits are mapped, so sub-status such as a comm failure
        /// or local override is lost, though XML-DA's qualityBits has values for those; a quality
        /// of 24, for example, is below 64 and gives bad.
        /// </summary>
        static qualityBits Quality(clsNBSOPCItem.OPCQuality quality) =>
            (int)quality >= 192 ? qualityBits.good : (int)quality >= 64 ? qualityBits.uncertain : qualityBits.bad;

        /// <summary>Adds the error to the reply's list once and gives its id for the item's ResultID.</summary>
        static XmlQualifiedName Fail(List<OPCError> errors, string code, string itemName)
        {
            var id = new XmlQualifiedName(code, Ns);
            if (!errors.Any(e => e.ID == id))
                errors.Add(new OPCError { ID = id, Text = code + ": '" + itemName + "'" });
            return id;
        }
    }
}
