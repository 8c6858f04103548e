// The data and message types of the XML-DA service contract (Service.cs) and its client. They have
// the XML shapes of the types in XMLDA/Proxy/ServerList.cs (same XML namespace), but are types of
// their own: their quality and filter members are typed with this namespace's enums.
namespace ServiceReference1
{
    using System;
    using System.ComponentModel;
    using System.ServiceModel;
    using System.ServiceModel.Channels;
    using System.Threading.Tasks;
    using System.Xml;
    using System.Xml.Serialization;

    /// <summary>
    /// Holds the one namespace that every XmlType, XmlRoot, message body member and service
    /// contract in this file names, so all of them read and write the same XML namespace.
    /// </summary>
    internal static class Xmlda
    {
        /// <summary>
        /// Each operation Action below is this string with the operation name appended, e.g. the
        /// namespace followed by Read for Read.
        /// </summary>
        internal const string Ns = "http://opcfoundation.org/webservices/XMLDA/1.0/";
    }

    /// <summary>
    /// Request settings sent as attributes; a new instance asks for error text and leaves the
    /// diagnostic, time, path and name flags false.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class RequestOptions
    {
        /// <summary>
        /// These bools have no DefaultValue, so XmlSerializer writes all five attributes every
        /// time.
        /// </summary>
        [XmlAttribute] public bool ReturnErrorText = true;
        [XmlAttribute] public bool ReturnDiagnosticInfo;
        [XmlAttribute] public bool ReturnItemTime;
        [XmlAttribute] public bool ReturnItemPath;
        [XmlAttribute] public bool ReturnItemName;
        /// <summary>
        /// XmlSerializer leaves out a null string attribute, so an unset handle or locale sends
        /// nothing.
        /// </summary>
        [XmlAttribute] public string ClientRequestHandle;
        [XmlAttribute] public string LocaleID;
    }

    /// <summary>
    /// Common reply header; every response here except SubscriptionCancelResponse carries it as its
    /// first element.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class ReplyBase
    {
        /// <summary>
        /// DateTime attributes without a Specified companion are always written, and one missing
        /// from a reply reads as DateTime.MinValue.
        /// </summary>
        [XmlAttribute] public DateTime RcvTime;
        [XmlAttribute] public DateTime ReplyTime;
        [XmlAttribute] public string ClientRequestHandle;
        [XmlAttribute] public string RevisedLocaleID;
        [XmlAttribute] public serverState ServerState;
    }

    /// <summary>
    /// Server description returned by GetStatus; both arrays are written as repeated elements with
    /// no wrapping element.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class ServerStatus
    {
        public string StatusInfo;
        public string VendorInfo;
        [XmlElement("SupportedLocaleIDs")] public string[] SupportedLocaleIDs;
        [XmlElement("SupportedInterfaceVersions")] public interfaceVersion[] SupportedInterfaceVersions;
        [XmlAttribute] public DateTime StartTime;
        [XmlAttribute] public string ProductVersion;
    }

    /// <summary>
    /// One error of a reply: a Text element and an ID attribute written as a qualified XML name.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class OPCError
    {
        public string Text;
        [XmlAttribute] public XmlQualifiedName ID;
    }

    /// <summary>
    /// DefaultValue makes XmlSerializer omit each attribute that equals its default, so good
    /// quality, no limit and vendor 0 write an empty Quality element.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class OPCQuality
    {
        /// <summary>
        /// Initialised to good to match its DefaultValue, so a reply without the attribute reads
        /// back as the same value that was omitted on writing.
        /// </summary>
        [XmlAttribute, DefaultValue(qualityBits.good)] public qualityBits QualityField = qualityBits.good;
        [XmlAttribute, DefaultValue(limitBits.none)] public limitBits LimitField;
        [XmlAttribute, DefaultValue((byte)0)] public byte VendorField;
    }

    /// <summary>
    /// One item's value with its quality and identity, used in read, write and subscription reply
    /// lists.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class ItemValue
    {
        public string DiagnosticInfo;
        /// <summary>
        /// Typed object, so XmlSerializer writes the runtime type as xsi:type and reads known
        /// primitive types back as their CLR types.
        /// </summary>
        public object Value;
        public OPCQuality Quality;
        [XmlAttribute] public XmlQualifiedName ValueTypeQualifier;
        [XmlAttribute] public string ItemPath;
        [XmlAttribute] public string ItemName;
        [XmlAttribute] public string ClientItemHandle;
        /// <summary>
        /// Timestamp is written only when TimestampSpecified is true; after reading, the flag tells
        /// whether the reply carried one.
        /// </summary>
        [XmlAttribute] public DateTime Timestamp;
        [XmlIgnore] public bool TimestampSpecified;
        /// <summary>
        /// A reply without this attribute leaves it null.
        /// </summary>
        [XmlAttribute] public XmlQualifiedName ResultID;
    }

    /// <summary>
    /// Names one item by path and name, as the ItemIDs of GetProperties.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class ItemIdentifier
    {
        [XmlAttribute] public string ItemPath;
        [XmlAttribute] public string ItemName;
    }

    /// <summary>
    /// One property of an item; Value is object-typed like ItemValue.Value, and Name is a qualified
    /// name.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class ItemProperty
    {
        public object Value;
        [XmlAttribute] public XmlQualifiedName Name;
        [XmlAttribute] public string Description;
        [XmlAttribute] public string ItemPath;
        [XmlAttribute] public string ItemName;
        [XmlAttribute] public XmlQualifiedName ResultID;
    }

    /// <summary>
    /// The properties of one item, as one entry of GetPropertiesResponse.PropertyLists.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class PropertyReplyList
    {
        [XmlElement("Properties")] public ItemProperty[] Properties;
        [XmlAttribute] public string ItemPath;
        [XmlAttribute] public string ItemName;
        [XmlAttribute] public XmlQualifiedName ResultID;
    }

    /// <summary>
    /// One node of a Browse reply; IsItem and HasChildren have no Specified flag and are always
    /// written.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class BrowseElement
    {
        [XmlElement("Properties")] public ItemProperty[] Properties;
        [XmlAttribute] public string Name;
        [XmlAttribute] public string ItemPath;
        [XmlAttribute] public string ItemName;
        [XmlAttribute] public bool IsItem;
        [XmlAttribute] public bool HasChildren;
    }

    /// <summary>
    /// One item to read; MaxAge is sent only when MaxAgeSpecified is true.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class ReadRequestItem
    {
        [XmlAttribute] public string ItemPath;
        [XmlAttribute] public string ItemName;
        [XmlAttribute] public string ClientItemHandle;
        [XmlAttribute] public int MaxAge;
        [XmlIgnore] public bool MaxAgeSpecified;
    }

    /// <summary>
    /// Items are written as repeated Items elements, with the list-level ItemPath as an attribute
    /// beside them.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class ReadRequestItemList
    {
        [XmlElement("Items")] public ReadRequestItem[] Items;
        [XmlAttribute] public string ItemPath;
    }

    /// <summary>
    /// Reply list shared by ReadResponse and WriteResponse.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class ReplyItemList
    {
        [XmlElement("Items")] public ItemValue[] Items;
        [XmlAttribute] public string Reserved;
    }

    /// <summary>
    /// Entries are full ItemValue objects, so each written item carries its value and can carry
    /// quality and timestamp.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class WriteRequestItemList
    {
        [XmlElement("Items")] public ItemValue[] Items;
        [XmlAttribute] public string ItemPath;
    }

    /// <summary>
    /// Deadband, RequestedSamplingRate and EnableBuffering are each written only when their
    /// Specified flag is true; with all flags false only the path, name and handle strings go out.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class SubscribeRequestItem
    {
        [XmlAttribute] public string ItemPath;
        [XmlAttribute] public string ItemName;
        [XmlAttribute] public string ClientItemHandle;
        [XmlAttribute] public float Deadband;
        [XmlIgnore] public bool DeadbandSpecified;
        [XmlAttribute] public int RequestedSamplingRate;
        [XmlIgnore] public bool RequestedSamplingRateSpecified;
        [XmlAttribute] public bool EnableBuffering;
        [XmlIgnore] public bool EnableBufferingSpecified;
    }

    /// <summary>
    /// The list-level forms of the same three settings, each again gated by its Specified flag.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class SubscribeRequestItemList
    {
        [XmlElement("Items")] public SubscribeRequestItem[] Items;
        [XmlAttribute] public string ItemPath;
        [XmlAttribute] public float Deadband;
        [XmlIgnore] public bool DeadbandSpecified;
        [XmlAttribute] public int RequestedSamplingRate;
        [XmlIgnore] public bool RequestedSamplingRateSpecified;
        [XmlAttribute] public bool EnableBuffering;
        [XmlIgnore] public bool EnableBufferingSpecified;
    }

    /// <summary>
    /// Wraps one ItemValue with a revised sampling rate that counts only when
    /// RevisedSamplingRateSpecified is true.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class SubscribeItemValue
    {
        public ItemValue ItemValue;
        [XmlAttribute] public int RevisedSamplingRate;
        [XmlIgnore] public bool RevisedSamplingRateSpecified;
    }

    [XmlType(Namespace = Xmlda.Ns)]
    public class SubscribeReplyItemList
    {
        [XmlElement("Items")] public SubscribeItemValue[] Items;
        [XmlAttribute] public int RevisedSamplingRate;
        [XmlIgnore] public bool RevisedSamplingRateSpecified;
    }

    /// <summary>
    /// The items a polled refresh returns for one subscription handle.
    /// </summary>
    [XmlType(Namespace = Xmlda.Ns)]
    public class SubscribePolledRefreshReplyItemList
    {
        [XmlElement("Items")] public ItemValue[] Items;
        [XmlAttribute] public string SubscriptionHandle;
    }

    // Request and response bodies, one pair an operation, and their message wrappers.

    [XmlType(AnonymousType = true, Namespace = Xmlda.Ns), XmlRoot(Namespace = Xmlda.Ns)]
    public class GetStatus
    {
        [XmlAttribute] public string LocaleID;
        [XmlAttribute] public string ClientRequestHandle;
    }

    /// <summary>
    /// AnonymousType with XmlRoot makes each body class serialize as a top-level element named
    /// after the class, in the XML-DA namespace, with no named schema type of its own.
    /// </summary>
    [XmlType(AnonymousType = true, Namespace = Xmlda.Ns), XmlRoot(Namespace = Xmlda.Ns)]
    public class GetStatusResponse
    {
        public ReplyBase GetStatusResult;
        public ServerStatus Status;
    }

    [XmlType(AnonymousType = true, Namespace = Xmlda.Ns), XmlRoot(Namespace = Xmlda.Ns)]
    public class Read
    {
        /// <summary>
        /// A null Options or ItemList is left out of the Read element.
        /// </summary>
        public RequestOptions Options;
        public ReadRequestItemList ItemList;
    }

    [XmlType(AnonymousType = true, Namespace = Xmlda.Ns), XmlRoot(Namespace = Xmlda.Ns)]
    public class ReadResponse
    {
        /// <summary>
        /// The ReplyBase header comes first, then the values in RItemList, then any Errors as
        /// repeated elements.
        /// </summary>
        public ReplyBase ReadResult;
        public ReplyItemList RItemList;
        [XmlElement("Errors")] public OPCError[] Errors;
    }

    [XmlType(AnonymousType = true, Namespace = Xmlda.Ns), XmlRoot(Namespace = Xmlda.Ns)]
    public class Write
    {
        public RequestOptions Options;
        public WriteRequestItemList ItemList;
        /// <summary>
        /// Always written, as false when unset, since it has no Specified flag.
        /// </summary>
        [XmlAttribute] public bool ReturnValuesOnReply;
    }

    [XmlType(AnonymousType = true, Namespace = Xmlda.Ns), XmlRoot(Namespace = Xmlda.Ns)]
    public class WriteResponse
    {
        public ReplyBase WriteResult;
        public ReplyItemList RItemList;
        [XmlElement("Errors")] public OPCError[] Errors;
    }

    [XmlType(AnonymousType = true, Namespace = Xmlda.Ns), XmlRoot(Namespace = Xmlda.Ns)]
    public class Subscribe
    {
        public RequestOptions Options;
        public SubscribeRequestItemList ItemList;
        [XmlAttribute] public bool ReturnValuesOnReply;
        /// <summary>
        /// An int attribute with no Specified flag, so it is always sent, as 0 if never set.
        /// </summary>
        [XmlAttribute] public int SubscriptionPingRate;
    }

    [XmlType(AnonymousType = true, Namespace = Xmlda.Ns), XmlRoot(Namespace = Xmlda.Ns)]
    public class SubscribeResponse
    {
        public ReplyBase SubscribeResult;
        public SubscribeReplyItemList RItemList;
        [XmlElement("Errors")] public OPCError[] Errors;
        /// <summary>
        /// The string that SubscriptionPolledRefresh.ServerSubHandles and
        /// SubscriptionCancel.ServerSubHandle take.
        /// </summary>
        [XmlAttribute] public string ServerSubHandle;
    }

    [XmlType(AnonymousType = true, Namespace = Xmlda.Ns), XmlRoot(Namespace = Xmlda.Ns)]
    public class SubscriptionPolledRefresh
    {
        public RequestOptions Options;
        /// <summary>
        /// Several handles can go in one call, each written as its own ServerSubHandles element.
        /// </summary>
        [XmlElement("ServerSubHandles")] public string[] ServerSubHandles;
        /// <summary>
        /// HoldTime goes out only when HoldTimeSpecified is set, while WaitTime and ReturnAllItems
        /// are always written.
        /// </summary>
        [XmlAttribute] public DateTime HoldTime;
        [XmlIgnore] public bool HoldTimeSpecified;
        [XmlAttribute] public int WaitTime;
        [XmlAttribute] public bool ReturnAllItems;
    }

    [XmlType(AnonymousType = true, Namespace = Xmlda.Ns), XmlRoot(Namespace = Xmlda.Ns)]
    public class SubscriptionPolledRefreshResponse
    {
        public ReplyBase SubscriptionPolledRefreshResult;
        [XmlElement("InvalidServerSubHandles")] public string[] InvalidServerSubHandles;
        /// <summary>
        /// Each RItemList element of the reply becomes one entry here; InvalidServerSubHandles
        /// lists the handles the reply marks invalid.
        /// </summary>
        [XmlElement("RItemList")] public SubscribePolledRefreshReplyItemList[] RItemList;
        [XmlElement("Errors")] public OPCError[] Errors;
        /// <summary>
        /// Reads as false when the reply has no such attribute.
        /// </summary>
        [XmlAttribute] public bool DataBufferOverflow;
    }

    [XmlType(AnonymousType = true, Namespace = Xmlda.Ns), XmlRoot(Namespace = Xmlda.Ns)]
    public class SubscriptionCancel
    {
        [XmlAttribute] public string ServerSubHandle;
        [XmlAttribute] public string ClientRequestHandle;
    }

    [XmlType(AnonymousType = true, Namespace = Xmlda.Ns), XmlRoot(Namespace = Xmlda.Ns)]
    public class SubscriptionCancelResponse
    {
        /// <summary>
        /// The cancel reply carries only this handle and, unlike the other responses, no ReplyBase
        /// header.
        /// </summary>
        [XmlAttribute] public string ClientRequestHandle;
    }

    [XmlType(AnonymousType = true, Namespace = Xmlda.Ns), XmlRoot(Namespace = Xmlda.Ns)]
    public class Browse
    {
        [XmlElement("PropertyNames")] public XmlQualifiedName[] PropertyNames;
        [XmlAttribute] public string LocaleID;
        [XmlAttribute] public string ClientRequestHandle;
        [XmlAttribute] public string ItemPath;
        [XmlAttribute] public string ItemName;
        /// <summary>
        /// A BrowseResponse with MoreElements set returns a ContinuationPoint, which a later Browse
        /// can send back in this attribute.
        /// </summary>
        [XmlAttribute] public string ContinuationPoint;
        /// <summary>
        /// Always written, as 0 when unset.
        /// </summary>
        [XmlAttribute] public int MaxElementsReturned;
        /// <summary>
        /// An enum attribute with no DefaultValue, so its current value is always written.
        /// </summary>
        [XmlAttribute] public browseFilter BrowseFilter;
        [XmlAttribute] public string ElementNameFilter;
        [XmlAttribute] public string VendorFilter;
        [XmlAttribute] public bool ReturnAllProperties;
        [XmlAttribute] public bool ReturnPropertyValues;
        [XmlAttribute] public bool ReturnErrorText;
    }

    [XmlType(AnonymousType = true, Namespace = Xmlda.Ns), XmlRoot(Namespace = Xmlda.Ns)]
    public class BrowseResponse
    {
        public ReplyBase BrowseResult;
        [XmlElement("Elements")] public BrowseElement[] Elements;
        [XmlElement("Errors")] public OPCError[] Errors;
        /// <summary>
        /// The pair to check before sending another Browse with this ContinuationPoint.
        /// </summary>
        [XmlAttribute] public string ContinuationPoint;
        [XmlAttribute] public bool MoreElements;
    }

    [XmlType(AnonymousType = true, Namespace = Xmlda.Ns), XmlRoot(Namespace = Xmlda.Ns)]
    public class GetProperties
    {
        /// <summary>
        /// Each item id is written as its own ItemIDs element, and each property name as its own
        /// PropertyNames element.
        /// </summary>
        [XmlElement("ItemIDs")] public ItemIdentifier[] ItemIDs;
        [XmlElement("PropertyNames")] public XmlQualifiedName[] PropertyNames;
        [XmlAttribute] public string LocaleID;
        [XmlAttribute] public string ClientRequestHandle;
        [XmlAttribute] public string ItemPath;
        [XmlAttribute] public bool ReturnAllProperties;
        [XmlAttribute] public bool ReturnPropertyValues;
        [XmlAttribute] public bool ReturnErrorText;
    }

    [XmlType(AnonymousType = true, Namespace = Xmlda.Ns), XmlRoot(Namespace = Xmlda.Ns)]
    public class GetPropertiesResponse
    {
        public ReplyBase GetPropertiesResult;
        /// <summary>
        /// Each PropertyLists element of the reply becomes one PropertyReplyList.
        /// </summary>
        [XmlElement("PropertyLists")] public PropertyReplyList[] PropertyLists;
        [XmlElement("Errors")] public OPCError[] Errors;
    }

    /// <summary>
    /// With IsWrapped false the body member's element is the SOAP body's only child, so the
    /// GetStatus element itself goes on the wire with no wrapper around it.
    /// </summary>
    [MessageContract(IsWrapped = false)]
    public class GetStatusRequest { [MessageBodyMember(Namespace = Xmlda.Ns, Order = 0)] public GetStatus GetStatus; }

    /// <summary>
    /// The response message types end in 1 because the plain response names already belong to the
    /// body classes.
    /// </summary>
    [MessageContract(IsWrapped = false)]
    public class GetStatusResponse1 { [MessageBodyMember(Namespace = Xmlda.Ns, Order = 0)] public GetStatusResponse GetStatusResponse; }

    [MessageContract(IsWrapped = false)]
    public class ReadRequest { [MessageBodyMember(Namespace = Xmlda.Ns, Order = 0)] public Read Read; }

    [MessageContract(IsWrapped = false)]
    public class ReadResponse1 { [MessageBodyMember(Namespace = Xmlda.Ns, Order = 0)] public ReadResponse ReadResponse; }

    [MessageContract(IsWrapped = false)]
    public class WriteRequest { [MessageBodyMember(Namespace = Xmlda.Ns, Order = 0)] public Write Write; }

    [MessageContract(IsWrapped = false)]
    public class WriteResponse1 { [MessageBodyMember(Namespace = Xmlda.Ns, Order = 0)] public WriteResponse WriteResponse; }

    [MessageContract(IsWrapped = false)]
    public class SubscribeRequest { [MessageBodyMember(Namespace = Xmlda.Ns, Order = 0)] public Subscribe Subscribe; }

    [MessageContract(IsWrapped = false)]
    public class SubscribeResponse1 { [MessageBodyMember(Namespace = Xmlda.Ns, Order = 0)] public SubscribeResponse SubscribeResponse; }

    [MessageContract(IsWrapped = false)]
    public class SubscriptionPolledRefreshRequest { [MessageBodyMember(Namespace = Xmlda.Ns, Order = 0)] public SubscriptionPolledRefresh SubscriptionPolledRefresh; }

    [MessageContract(IsWrapped = false)]
    public class SubscriptionPolledRefreshResponse1 { [MessageBodyMember(Namespace = Xmlda.Ns, Order = 0)] public SubscriptionPolledRefreshResponse SubscriptionPolledRefreshResponse; }

    [MessageContract(IsWrapped = false)]
    public class SubscriptionCancelRequest { [MessageBodyMember(Namespace = Xmlda.Ns, Order = 0)] public SubscriptionCancel SubscriptionCancel; }

    [MessageContract(IsWrapped = false)]
    public class SubscriptionCancelResponse1 { [MessageBodyMember(Namespace = Xmlda.Ns, Order = 0)] public SubscriptionCancelResponse SubscriptionCancelResponse; }

    [MessageContract(IsWrapped = false)]
    public class BrowseRequest { [MessageBodyMember(Namespace = Xmlda.Ns, Order = 0)] public Browse Browse; }

    [MessageContract(IsWrapped = false)]
    public class BrowseResponse1 { [MessageBodyMember(Namespace = Xmlda.Ns, Order = 0)] public BrowseResponse BrowseResponse; }

    [MessageContract(IsWrapped = false)]
    public class GetPropertiesRequest { [MessageBodyMember(Namespace = Xmlda.Ns, Order = 0)] public GetProperties GetProperties; }

    [MessageContract(IsWrapped = false)]
    public class GetPropertiesResponse1 { [MessageBodyMember(Namespace = Xmlda.Ns, Order = 0)] public GetPropertiesResponse GetPropertiesResponse; }

    /// <summary>
    ///     The operations of <see cref="Service" /> in their synchronous form, which the WCF client calls: Mono's WCF
    ///     client gives no task for a Task-returning operation.
    /// </summary>
    [ServiceContract(Namespace = Xmlda.Ns, ConfigurationName = "ServiceReference1.ServiceSync")]
    public interface ServiceSync
    {
        /// <summary>
        /// ReplyAction "*" accepts a reply with any action; XmlSerializerFormat makes WCF serialize
        /// with XmlSerializer, which honours the Xml attributes above, and SupportFaults extends
        /// that to faults.
        /// </summary>
        [OperationContract(Action = Xmlda.Ns + "GetStatus", ReplyAction = "*"), XmlSerializerFormat(SupportFaults = true)]
        GetStatusResponse1 GetStatus(GetStatusRequest request);
        [OperationContract(Action = Xmlda.Ns + "Read", ReplyAction = "*"), XmlSerializerFormat(SupportFaults = true)]
        ReadResponse1 Read(ReadRequest request);
        [OperationContract(Action = Xmlda.Ns + "Write", ReplyAction = "*"), XmlSerializerFormat(SupportFaults = true)]
        WriteResponse1 Write(WriteRequest request);
        [OperationContract(Action = Xmlda.Ns + "Subscribe", ReplyAction = "*"), XmlSerializerFormat(SupportFaults = true)]
        SubscribeResponse1 Subscribe(SubscribeRequest request);
        [OperationContract(Action = Xmlda.Ns + "SubscriptionPolledRefresh", ReplyAction = "*"), XmlSerializerFormat(SupportFaults = true)]
        SubscriptionPolledRefreshResponse1 SubscriptionPolledRefresh(SubscriptionPolledRefreshRequest request);
        [OperationContract(Action = Xmlda.Ns + "SubscriptionCancel", ReplyAction = "*"), XmlSerializerFormat(SupportFaults = true)]
        SubscriptionCancelResponse1 SubscriptionCancel(SubscriptionCancelRequest request);
        [OperationContract(Action = Xmlda.Ns + "Browse", ReplyAction = "*"), XmlSerializerFormat(SupportFaults = true)]
        BrowseResponse1 Browse(BrowseRequest request);
        [OperationContract(Action = Xmlda.Ns + "GetProperties", ReplyAction = "*"), XmlSerializerFormat(SupportFaults = true)]
        GetPropertiesResponse1 GetProperties(GetPropertiesRequest request);
    }

    /// <summary>
    ///     The WCF client of the XML-DA service: each call wraps its body in the operation's request message and runs
    ///     the synchronous operation on a task.
    /// </summary>
    public class ServiceClient : ClientBase<ServiceSync>, Service
    {
        /// <summary>
        /// Binding and address go straight to ClientBase, so the endpoint does not come from
        /// configuration.
        /// </summary>
        public ServiceClient(Binding binding, EndpointAddress remoteAddress) : base(binding, remoteAddress)
        {
        }

        /// <summary>
        /// Task.Run moves each blocking channel call to the thread pool, so a fault or
        /// communication error surfaces when the task is awaited, not at the call.
        /// </summary>
        public Task<GetStatusResponse1> GetStatusAsync(GetStatusRequest request) => Task.Run(() => Channel.GetStatus(request));
        public Task<ReadResponse1> ReadAsync(ReadRequest request) => Task.Run(() => Channel.Read(request));
        public Task<WriteResponse1> WriteAsync(WriteRequest request) => Task.Run(() => Channel.Write(request));
        public Task<SubscribeResponse1> SubscribeAsync(SubscribeRequest request) => Task.Run(() => Channel.Subscribe(request));
        public Task<SubscriptionPolledRefreshResponse1> SubscriptionPolledRefreshAsync(SubscriptionPolledRefreshRequest request) => Task.Run(() => Channel.SubscriptionPolledRefresh(request));
        public Task<SubscriptionCancelResponse1> SubscriptionCancelAsync(SubscriptionCancelRequest request) => Task.Run(() => Channel.SubscriptionCancel(request));
        public Task<BrowseResponse1> BrowseAsync(BrowseRequest request) => Task.Run(() => Channel.Browse(request));
        public Task<GetPropertiesResponse1> GetPropertiesAsync(GetPropertiesRequest request) => Task.Run(() => Channel.GetProperties(request));

        /// <summary>
        /// The body overloads wrap the body in its request message, e.g. ReadAsync(read) sends a
        /// ReadRequest whose Read member is read, and then defer to the overloads above.
        /// </summary>
        public Task<GetStatusResponse1> GetStatusAsync(GetStatus body) => GetStatusAsync(new GetStatusRequest { GetStatus = body });
        public Task<ReadResponse1> ReadAsync(Read body) => ReadAsync(new ReadRequest { Read = body });
        public Task<WriteResponse1> WriteAsync(Write body) => WriteAsync(new WriteRequest { Write = body });
        public Task<SubscribeResponse1> SubscribeAsync(Subscribe body) => SubscribeAsync(new SubscribeRequest { Subscribe = body });
        public Task<SubscriptionPolledRefreshResponse1> SubscriptionPolledRefreshAsync(SubscriptionPolledRefresh body) => SubscriptionPolledRefreshAsync(new SubscriptionPolledRefreshRequest { SubscriptionPolledRefresh = body });
        public Task<SubscriptionCancelResponse1> SubscriptionCancelAsync(SubscriptionCancel body) => SubscriptionCancelAsync(new SubscriptionCancelRequest { SubscriptionCancel = body });
        public Task<BrowseResponse1> BrowseAsync(Browse body) => BrowseAsync(new BrowseRequest { Browse = body });
        public Task<GetPropertiesResponse1> GetPropertiesAsync(GetProperties body) => GetPropertiesAsync(new GetPropertiesRequest { GetProperties = body });

        /// <summary>
        /// BeginOpen and EndOpen are reached through ICommunicationObject; FromAsync turns the pair
        /// into a task that completes when the client is open and faults if opening fails.
        /// </summary>
        public Task OpenAsync() => Task.Factory.FromAsync(((ICommunicationObject)this).BeginOpen, ((ICommunicationObject)this).EndOpen, null);
    }
}
