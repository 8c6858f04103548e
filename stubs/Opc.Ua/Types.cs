// Stand-in for the OPC Foundation UA client stack (not served by any package registry): the types
// and members that EvreRen.OPC.Client's ClientUABase and VariableUA call, as plain data types and settings. The
// services answer from the in-process simulated UA server in SimulatedServer.cs.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;

namespace Opc.Ua
{
    public enum ApplicationType { Server, Client, ClientAndServer, DiscoveryServer }

    public enum MessageSecurityMode { Invalid, None, Sign, SignAndEncrypt }

    public enum NodeClass { Unspecified = 0, Object = 1, Variable = 2, Method = 4, ObjectType = 8, VariableType = 16, ReferenceType = 32, DataType = 64, View = 128 }

    public enum TimestampsToReturn { Source, Server, Both, Neither }

    public enum MonitoringMode { Disabled, Sampling, Reporting }

    public enum IssuedTokenType { AccessToken }

    public static class Attributes
    {
        public const uint Description = 5;
        public const uint Value = 13;
        public const uint AccessLevel = 17;
    }

    public static class Utils
    {
        public const string UriSchemeHttps = "https";
        public const string UriSchemeOpcTcp = "opc.tcp";
    }

    /// <summary>The status codes the simulated server answers with (values of the UA specification).</summary>
    public static class StatusCodes
    {
        public const uint Good = 0;
        public const uint Uncertain = 0x40000000;
        public const uint Bad = 0x80000000;
        public const uint BadUnexpectedError = 0x80010000;
        public const uint BadNodeIdUnknown = 0x80340000;
        public const uint BadAttributeIdInvalid = 0x80350000;
        public const uint BadNotWritable = 0x803B0000;
        public const uint BadNotConnected = 0x808A0000;
        public const uint BadHistoryOperationUnsupported = 0x80720000;
        public const uint BadMethodInvalid = 0x80750000;

        internal static string Name(uint code)
        {
            foreach (var field in typeof(StatusCodes).GetFields())
                if ((uint)field.GetValue(null) == code)
                    return field.Name;
            return $"0x{code:X8}";
        }
    }

    public struct StatusCode
    {
        public StatusCode(uint code) { Code = code; }
        public uint Code { get; }
        public static bool IsGood(StatusCode code) => (code.Code & 0xC0000000) == 0;
        public static bool IsUncertain(StatusCode code) => (code.Code & 0xC0000000) == 0x40000000;
        public static bool IsBad(StatusCode code) => (code.Code & 0x80000000) != 0;
        public static implicit operator StatusCode(uint code) => new StatusCode(code);
        public override string ToString() => StatusCodes.Name(Code);
    }

    public class ServiceResult
    {
        public ServiceResult(StatusCode code) { StatusCode = code; }
        public StatusCode StatusCode { get; }
        public override string ToString() => StatusCode.ToString();
    }

    public class ServiceResultException : Exception
    {
        public ServiceResultException(StatusCode code) : this(code.Code, code.ToString()) { }

        public ServiceResultException(uint code, string message) : base(message)
        {
            Result = new ServiceResult(code);
        }

        public ServiceResult Result { get; }
        public ServiceResult InnerResult { get; }
        public StatusCode StatusCode => Result.StatusCode;
    }

    /// <summary>A node id: "ns=2;s=/Root/BF_1/Temp/PV", "i=85".</summary>
    public class NodeId : IEquatable<NodeId>
    {
        public NodeId(object identifier, ushort namespaceIndex)
        {
            Identifier = identifier;
            NamespaceIndex = namespaceIndex;
        }

        /// <summary>Parses the text form; null or text without an identifier gives the null node (i=0).</summary>
        public NodeId(string text)
        {
            Identifier = 0u;
            if (string.IsNullOrEmpty(text))
                return;
            if (text.StartsWith("ns=", StringComparison.Ordinal))
            {
                int semicolon = text.IndexOf(';');
                NamespaceIndex = ushort.Parse(text.Substring(3, semicolon - 3));
                text = text.Substring(semicolon + 1);
            }
            // Only the i= (numeric) and s= (string) identifier forms are read here. The g= (Guid)
            // and b= (opaque) forms, which the UA stack parses, throw.
            if (text.StartsWith("i=", StringComparison.Ordinal))
                Identifier = uint.Parse(text.Substring(2));
            else if (text.StartsWith("s=", StringComparison.Ordinal))
                Identifier = text.Substring(2);
            else
                throw new ServiceResultException(StatusCodes.BadNodeIdUnknown, $"Invalid node id '{text}'");
        }

        public object Identifier { get; }
        public ushort NamespaceIndex { get; }

        public override string ToString() => (NamespaceIndex == 0 ? "" : $"ns={NamespaceIndex};") + (Identifier is string ? "s=" : "i=") + Identifier;
        public bool Equals(NodeId other) => other != null && other.ToString() == ToString();
        public override bool Equals(object obj) => Equals(obj as NodeId);
        public override int GetHashCode() => ToString().GetHashCode();
    }

    public class ExpandedNodeId
    {
        private readonly NodeId nodeId;
        public ExpandedNodeId(NodeId nodeId) { this.nodeId = nodeId; }
        public object Identifier => nodeId.Identifier;
        public ushort NamespaceIndex => nodeId.NamespaceIndex;
        public override string ToString() => nodeId.ToString();
        public static explicit operator NodeId(ExpandedNodeId id) => id.nodeId;
        public static implicit operator ExpandedNodeId(NodeId id) => new ExpandedNodeId(id);
    }

    public static class ObjectIds
    {
        public static readonly NodeId RootFolder = new NodeId(84u, 0);
        public static readonly NodeId ObjectsFolder = new NodeId(85u, 0);
        public static readonly NodeId AggregateFunction_Interpolative = new NodeId(2341u, 0);
        public static readonly NodeId AggregateFunction_Average = new NodeId(2342u, 0);
        public static readonly NodeId AggregateFunction_TimeAverage = new NodeId(2343u, 0);
        public static readonly NodeId AggregateFunction_Total = new NodeId(2344u, 0);
        public static readonly NodeId AggregateFunction_Minimum = new NodeId(2346u, 0);
        public static readonly NodeId AggregateFunction_Maximum = new NodeId(2347u, 0);
        public static readonly NodeId AggregateFunction_Count = new NodeId(2352u, 0);
    }

    public static class ReferenceTypeIds
    {
        public static readonly NodeId HasEventSource = new NodeId(36u, 0);
        public static readonly NodeId HasNotifier = new NodeId(48u, 0);
        public static readonly NodeId HasCause = new NodeId(53u, 0);
    }

    public class LocalizedText
    {
        public static readonly LocalizedText Null = new LocalizedText(null);
        public LocalizedText(string text) { Text = text; }
        public string Text { get; }
        public override string ToString() => Text;
        public static implicit operator LocalizedText(string text) => new LocalizedText(text);
    }

    public class QualifiedName
    {
        public QualifiedName(string name, ushort namespaceIndex) { Name = name; NamespaceIndex = namespaceIndex; }
        public string Name { get; }
        public ushort NamespaceIndex { get; }
    }

    public struct Variant
    {
        public Variant(object value) { Value = value; }
        public object Value { get; set; }
    }

    public class DataValue
    {
        public DataValue() { }
        public DataValue(Variant value) { Value = value.Value; }
        public object Value { get; set; }
        public StatusCode StatusCode { get; set; }
        public DateTime SourceTimestamp { get; set; }
        public DateTime ServerTimestamp { get; set; }
        public T GetValue<T>(T defaultValue) => Value is T value ? value : defaultValue;
        public object GetValue(Type expectedType) => Value != null && expectedType.IsInstanceOfType(Value) ? Value : null;
        public static bool IsGood(DataValue value) => value != null && StatusCode.IsGood(value.StatusCode);
        public static bool IsUncertain(DataValue value) => value != null && StatusCode.IsUncertain(value.StatusCode);
    }

    public class Range { public double Low { get; set; } public double High { get; set; } }

    public class EUInformation { public LocalizedText DisplayName { get; set; } }

    public class ExtensionObject
    {
        public ExtensionObject(object body) { Body = body; }
        public object Body { get; }
    }

    public class DiagnosticInfo { }
    public class RequestHeader { }
    public class ResponseHeader { public StatusCode ServiceResult { get; set; } public override string ToString() => ServiceResult.ToString(); }

    public class ReadValueId { public NodeId NodeId { get; set; } public uint AttributeId { get; set; } }
    public class WriteValue { public NodeId NodeId { get; set; } public uint AttributeId { get; set; } public DataValue Value { get; set; } }
    public class HistoryReadValueId { public NodeId NodeId { get; set; } public byte[] ContinuationPoint { get; set; } }

    public class HistoryReadResult
    {
        public StatusCode StatusCode { get; set; }
        public byte[] ContinuationPoint { get; set; }
        public ExtensionObject HistoryData { get; set; }
    }

    public class HistoryData { public DataValueCollection DataValues { get; set; } = new DataValueCollection(); }

    public class ReadRawModifiedDetails
    {
        public DateTime StartTime { get; set; }
        public DateTime EndTime { get; set; }
        public bool IsReadModified { get; set; }
        public uint NumValuesPerNode { get; set; }
        public bool ReturnBounds { get; set; }
    }

    public class ReadProcessedDetails
    {
        public DateTime StartTime { get; set; }
        public DateTime EndTime { get; set; }
        public double ProcessingInterval { get; set; }
        public NodeIdCollection AggregateType { get; } = new NodeIdCollection();
    }

    public class DataChangeNotification { public MonitoredItemNotificationCollection MonitoredItems { get; } = new MonitoredItemNotificationCollection(); }
    public class MonitoredItemNotification { public uint ClientHandle { get; set; } public DataValue Value { get; set; } }
    public class NotificationMessage { public ExtensionObjectCollection NotificationData { get; } = new ExtensionObjectCollection(); }

    public class ReferenceDescription
    {
        public ExpandedNodeId NodeId { get; set; }
        public QualifiedName BrowseName { get; set; }
        public LocalizedText DisplayName { get; set; }
        public NodeClass NodeClass { get; set; }
    }

    public interface IReference { NodeId ReferenceTypeId { get; } }
    public interface INode { NodeId NodeId { get; } }
    public class Node : INode { public NodeId NodeId { get; set; } }
    public class VariableNode : Node { public IList<IReference> ReferenceTable { get; } = new List<IReference>(); }

    public class StringCollection : List<string> { }
    public class NodeIdCollection : List<NodeId> { }
    public class DataValueCollection : List<DataValue> { }
    public class StatusCodeCollection : List<StatusCode> { }
    public class DiagnosticInfoCollection : List<DiagnosticInfo> { }
    public class ReadValueIdCollection : List<ReadValueId> { }
    public class WriteValueCollection : List<WriteValue> { }
    public class HistoryReadValueIdCollection : List<HistoryReadValueId> { }
    public class HistoryReadResultCollection : List<HistoryReadResult> { }
    public class ReferenceDescriptionCollection : List<ReferenceDescription> { }
    public class ExtensionObjectCollection : List<ExtensionObject> { }
    public class MonitoredItemNotificationCollection : List<MonitoredItemNotification> { }
    public class EndpointDescriptionCollection : List<EndpointDescription> { }
    public class ApplicationDescriptionCollection : List<ApplicationDescription> { }
    public class TransportConfigurationCollection : List<TransportConfiguration> { }

    public class ApplicationDescription
    {
        public LocalizedText ApplicationName { get; set; }
        public ApplicationType ApplicationType { get; set; }
        public StringCollection DiscoveryUrls { get; } = new StringCollection();
    }

    public class EndpointDescription
    {
        public string EndpointUrl { get; set; }
        public MessageSecurityMode SecurityMode { get; set; }
        public string SecurityPolicyUri { get; set; }
        public ApplicationDescription Server { get; set; }
        public override string ToString() => $"{EndpointUrl} {SecurityMode} {SecurityPolicyUri}";
    }

    public class EndpointConfiguration
    {
        public int OperationTimeout { get; set; } = 120000;
        public static EndpointConfiguration Create() => new EndpointConfiguration();
        public static EndpointConfiguration Create(ApplicationConfiguration configuration) =>
            new EndpointConfiguration { OperationTimeout = configuration?.TransportQuotas?.OperationTimeout ?? 120000 };
    }

    public class ConfiguredEndpointCollection { }

    public class ConfiguredEndpoint
    {
        /// <summary>
        /// The collection and the configuration are dropped here, while the UA stack keeps the
        /// configuration as the endpoint's Configuration.
        /// </summary>
        public ConfiguredEndpoint(ConfiguredEndpointCollection collection, EndpointDescription description, EndpointConfiguration configuration)
        {
            Description = description;
            EndpointUrl = new Uri(description.EndpointUrl);
        }

        public EndpointDescription Description { get; }
        public Uri EndpointUrl { get; set; }
        public override string ToString() => $"{EndpointUrl} {Description.SecurityMode} {Description.SecurityPolicyUri}";
    }

    /// <summary>Asks a server for its endpoints; fails, as a connection would, when no server answers at the url.</summary>
    public class DiscoveryClient : IDisposable
    {
        private readonly Uri url;
        private DiscoveryClient(Uri url) { this.url = url; }
        /// <summary>
        /// The configuration is dropped, and GetEndpoints does not pass profileUris on. No endpoint
        /// is filtered out by transport profile, unlike a UA server.
        /// </summary>
        public static DiscoveryClient Create(Uri url, EndpointConfiguration configuration) => new DiscoveryClient(url);
        public EndpointDescriptionCollection GetEndpoints(StringCollection profileUris) => Simulation.SimulatedServer.GetEndpoints(url);

        /// <summary>
        /// serverUris is ignored, and the one application of the first endpoint is always returned,
        /// so a filter that matches no server still gives one.
        /// </summary>
        public ApplicationDescriptionCollection FindServers(StringCollection serverUris)
        {
            var servers = new ApplicationDescriptionCollection();
            servers.Add(GetEndpoints(null)[0].Server);
            return servers;
        }

        public void Dispose() { }
    }

    public interface IUserIdentity { }

    public class IssuedIdentityToken
    {
        public byte[] DecryptedTokenData { get; set; }
        public IssuedTokenType IssuedTokenType { get; set; }
    }

    /// <summary>A user identity; the simulated server admits every identity (a sign-in service is not rebuilt).</summary>
    public class UserIdentity : IUserIdentity
    {
        public UserIdentity() { }
        /// <summary>
        /// The password is not kept, and the certificate and issued-token constructors store
        /// nothing. The UA stack builds a user identity token from each of them.
        /// </summary>
        public UserIdentity(string userName, string password) { UserName = userName; }
        public UserIdentity(X509Certificate2 certificate) { }
        public UserIdentity(IssuedIdentityToken token) { }
        public string UserName { get; }
    }

    /// <summary>Checks that a service returned one result per request.</summary>
    public class ClientBase
    {
        public static void ValidateResponse(IList response, IList request)
        {
            if (response == null || response.Count != request.Count)
                throw new ServiceResultException(StatusCodes.BadUnexpectedError, "The response does not answer every request.");
        }

        public static void ValidateDiagnosticInfos(DiagnosticInfoCollection response, IList request)
        {
            if (response != null && response.Count > 0 && response.Count != request.Count)
                throw new ServiceResultException(StatusCodes.BadUnexpectedError, "The diagnostics do not answer every request.");
        }
    }

    public class SessionClient : ClientBase
    {
        public bool Connected { get; protected set; }
    }

    // Application configuration: plain settings, certificates are neither made nor checked.

    public class ApplicationConfiguration
    {
        public string ApplicationName { get; set; }
        public ApplicationType ApplicationType { get; set; }
        public string ApplicationUri { get; set; }
        public string ProductUri { get; set; }
        public SecurityConfiguration SecurityConfiguration { get; set; }
        public TransportConfigurationCollection TransportConfigurations { get; set; }
        public TransportQuotas TransportQuotas { get; set; }
        public ClientConfiguration ClientConfiguration { get; set; }
        public TraceConfiguration TraceConfiguration { get; set; }
        public bool DisableHiResClock { get; set; }
        public CertificateValidator CertificateValidator { get; } = new CertificateValidator();

        public Task Validate(ApplicationType applicationType)
        {
            // Only the application name and the security and client sections are checked here. The
            // Validate of the UA stack also checks the security settings, such as the application
            // certificate, and prepares the certificate validator.
            if (string.IsNullOrEmpty(ApplicationName) || SecurityConfiguration == null || ClientConfiguration == null)
                throw new ServiceResultException(StatusCodes.Bad, "The application configuration is incomplete.");
            return Task.FromResult(true);
        }
    }

    public class CertificateStoreIdentifier
    {
        public string StoreType { get; set; }
        public string StorePath { get; set; }
        public ICertificateStore OpenStore() => new CertificateStore();
    }

    public class CertificateIdentifier : CertificateStoreIdentifier
    {
        public string SubjectName { get; set; }
        public string Thumbprint { get; set; }
        /// <summary>
        /// Always gives null, as if no certificate were in the store, where the UA stack looks the
        /// certificate up by subject name or thumbprint.
        /// </summary>
        public Task<X509Certificate2> Find() => Task.FromResult<X509Certificate2>(null);
    }

    public class CertificateTrustList : CertificateStoreIdentifier { }

    public interface ICertificateStore : IDisposable
    {
        Task<bool> Delete(string thumbprint);
    }

    internal class CertificateStore : ICertificateStore
    {
        /// <summary>
        /// Deletes nothing and always reports false.
        /// </summary>
        public Task<bool> Delete(string thumbprint) => Task.FromResult(false);
        public void Dispose() { }
    }

    public class SecurityConfiguration
    {
        public CertificateIdentifier ApplicationCertificate { get; set; }
        public CertificateTrustList TrustedIssuerCertificates { get; set; }
        public CertificateTrustList TrustedPeerCertificates { get; set; }
        public CertificateStoreIdentifier RejectedCertificateStore { get; set; }
        public int NonceLength { get; set; }
        public bool AutoAcceptUntrustedCertificates { get; set; }
        public bool RejectSHA1SignedCertificates { get; set; }
        public ushort MinimumCertificateKeySize { get; set; }
    }

    public class TransportConfiguration
    {
        public string UriScheme { get; set; }
        public string TypeName { get; set; }
    }

    public class TransportQuotas
    {
        public int OperationTimeout { get; set; }
        public int MaxStringLength { get; set; }
        public int MaxByteStringLength { get; set; }
        public int MaxArrayLength { get; set; }
        public int MaxMessageSize { get; set; }
        public int MaxBufferSize { get; set; }
        public int ChannelLifetime { get; set; }
        public int SecurityTokenLifetime { get; set; }
    }

    public class ClientConfiguration
    {
        public int DefaultSessionTimeout { get; set; }
        public StringCollection WellKnownDiscoveryUrls { get; } = new StringCollection();
        public EndpointDescriptionCollection DiscoveryServers { get; set; }
        public string EndpointCacheFilePath { get; set; }
        public int MinSubscriptionLifetime { get; set; }
    }

    public class TraceConfiguration
    {
        public string OutputFilePath { get; set; }
        public bool DeleteOnLoad { get; set; }
        public int TraceMasks { get; set; }
    }

    public delegate void CertificateValidationEventHandler(CertificateValidator validator, CertificateValidationEventArgs e);

    public class CertificateValidationEventArgs : EventArgs
    {
        public X509Certificate2 Certificate { get; set; }
        public bool Accept { get; set; }
    }

    public class CertificateValidator
    {
        /// <summary>
        /// The event is never raised here, so a handler added to it is never called. The UA stack
        /// raises it for a certificate that fails validation.
        /// </summary>
        public event CertificateValidationEventHandler CertificateValidation;
    }
}

namespace Opc.Ua.Configuration
{
    public class ApplicationInstance
    {
        public string ApplicationName { get; set; }
        public ApplicationType ApplicationType { get; set; }
        public ApplicationConfiguration ApplicationConfiguration { get; set; }

        /// <summary>The stand-in makes no certificate: the simulated server runs without security.</summary>
        public Task<bool> CheckApplicationInstanceCertificate(bool silent, ushort minimumKeySize, ushort lifeTimeInMonths) => Task.FromResult(true);
    }
}
