namespace ServiceReference1 {
    using System;
    using System.Xml.Serialization;
    using System.ServiceModel;
    using System.Threading.Tasks;
    using System.CodeDom.Compiler;
    
    
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.1")]
    public enum browseFilter {
        
        /// <remarks/>
        all,
        
        /// <remarks/>
        branch,
        
        /// <remarks/>
        item,
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.1")]
    public enum interfaceVersion {
        
        /// <remarks/>
        XML_DA_Version_1_0,
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.1")]
    public enum limitBits {
        
        /// <remarks/>
        none,
        
        /// <remarks/>
        low,
        
        /// <remarks/>
        high,
        
        /// <remarks/>
        constant,
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.1")]
    public enum qualityBits {
        
        /// <remarks/>
        bad = 0,
        
        /// <remarks/>
        badConfigurationError = 1,
        
        /// <remarks/>
        badNotConnected = 2,
        
        /// <remarks/>
        badDeviceFailure = 3,
        
        /// <remarks/>
        badSensorFailure = 4,
        
        /// <remarks/>
        badLastKnownValue = 5,
        
        /// <remarks/>
        badCommFailure = 6,
        
        /// <remarks/>
        badOutOfService = 7,
        
        /// <remarks/>
        badWaitingForInitialData = 8,
        
        /// <remarks/>
        uncertain = 9,
        
        /// <remarks/>
        uncertainLastUsableValue = 10,
        
        /// <remarks/>
        uncertainSensorNotAccurate = 11,
        
        /// <remarks/>
        uncertainEUExceeded = 12,
        
        /// <remarks/>
        uncertainSubNormal = 13,
        
        /// <remarks/>
        good = 14,
        
        /// <remarks/>
        goodLocalOverride = 15,
    }
    
    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.1")]
    public enum serverState {
        
        /// <remarks/>
        running,
        
        /// <remarks/>
        failed,
        
        /// <remarks/>
        noConfig,
        
        /// <remarks/>
        suspended,
        
        /// <remarks/>
        test,
        
        /// <remarks/>
        commFault,
    }
    
    /// <summary>
    /// Service interface
    /// </summary>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.Tools.ServiceModel.Svcutil", "2.0.1")]
    [System.ServiceModel.ServiceContractAttribute(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/", ConfigurationName="ServiceReference1.Service")]
    public interface Service {
        
        /// <summary>
        /// Return an OPC server's status information
        /// </summary>
        /// <remarks>
        /// 
        ///             The Status is used to obtain server status and other general information
        ///             in "generic" data types.<p></p>
        ///             The items of the <see cref="GetStatusReply"/> to be returned is controlled by the "reply options" 
        ///             in the <see cref="RequestOptions"/>. All items will be returned if a NULL array pointer 
        ///             is supplied for the <see cref="GetStatusRequest.localeIDs"/> and <see cref="GetStatusRequest.itemIDs"/>.
        ///             If quality items are not requested then the returned values for the qualities is zero, bad with no other qualifier.
        ///             If time items are not requested the FILETIME returned will be undefined and should be ignored by the client.
        ///         
        /// </remarks>
        [System.ServiceModel.OperationContractAttribute(Action="http://opcfoundation.org/webservices/XMLDA/1.0/GetStatus", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(float[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(int[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(uint[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(long[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(ulong[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(double[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(ushort[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(bool[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(string[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(System.DateTime[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(object[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(decimal[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(sbyte[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(short[]))]
        System.Threading.Tasks.Task<GetStatusResponse1> GetStatusAsync(GetStatusRequest request);
        
        /// <summary>
        /// Read synchronous <paramref name="itemIDs"/> from a given server subscription
        /// </summary>
        /// <remarks>
        /// 
        ///             The item values requested by <paramref name="itemIDs"/> are returned in {Item values requested}, 
        ///             in the order that the items were requested by the client.
        ///         
        /// </remarks>
        [System.ServiceModel.OperationContractAttribute(Action="http://opcfoundation.org/webservices/XMLDA/1.0/Read", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(float[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(int[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(uint[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(long[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(ulong[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(double[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(ushort[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(bool[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(string[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(System.DateTime[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(object[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(decimal[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(sbyte[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(short[]))]
        System.Threading.Tasks.Task<ReadResponse1> ReadAsync(ReadRequest request);
        
        /// <summary>
        /// Write <paramref name="itemValues"/> to a given server subscription
        /// </summary>
        /// <remarks>
        /// 
        ///             The item values requested to be written by <paramref name="itemValues"/> are returned in 
        ///             {Write errors}, in the same order that the items (as specified by {ItemID}) were 
        ///             requested by the client.
        ///         
        /// </remarks>
        [System.ServiceModel.OperationContractAttribute(Action="http://opcfoundation.org/webservices/XMLDA/1.0/Write", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(float[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(int[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(uint[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(long[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(ulong[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(double[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(ushort[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(bool[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(string[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(System.DateTime[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(object[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(decimal[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(sbyte[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(short[]))]
        System.Threading.Tasks.Task<WriteResponse1> WriteAsync(WriteRequest request);
        
        /// <summary>
        /// Create a new server subscription using the given time parameters
        /// </summary>
        /// <remarks>
        /// 
        ///             A new subscription is created. A server subscription is used to monitor
        ///             associations ("subscriptions") between data sources and places where
        ///             data may need to be stored in some more stable form than the process image.
        ///             The remaining service parameters specify how client wishes the items in the 
        ///             server subscription to be processed (e.g. the maximum time between updates)
        ///             and pass opaque information from the client to the server.
        ///         
        /// </remarks>
        [System.ServiceModel.OperationContractAttribute(Action="http://opcfoundation.org/webservices/XMLDA/1.0/Subscribe", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(float[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(int[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(uint[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(long[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(ulong[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(double[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(ushort[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(bool[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(string[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(System.DateTime[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(object[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(decimal[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(sbyte[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(short[]))]
        System.Threading.Tasks.Task<SubscribeResponse1> SubscribeAsync(SubscribeRequest request);
        
        /// <summary>
        /// Return the changed values for items in subscription
        /// </summary>
        /// <remarks>
        /// 
        ///             Only values that have changed will be returned
        ///             The <paramref name="waitTime"/> is the minimum amount of time that the server should wait before
        ///             returning if there are no data changes.  The <paramref name="waitTime"/> may be specified to any
        ///             value greater than zero, but will always be limited to a maximum of 60 seconds.  To simulate 
        ///             an asynchronous callback mechanism, the client uses a long <paramref name="waitTime"/>, which causes
        ///             updates to be returned to the client as soon as they occur.
        ///         
        /// </remarks>
        [System.ServiceModel.OperationContractAttribute(Action="http://opcfoundation.org/webservices/XMLDA/1.0/SubscriptionPolledRefresh", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(float[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(int[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(uint[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(long[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(ulong[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(double[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(ushort[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(bool[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(string[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(System.DateTime[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(object[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(decimal[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(sbyte[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(short[]))]
        System.Threading.Tasks.Task<SubscriptionPolledRefreshResponse1> SubscriptionPolledRefreshAsync(SubscriptionPolledRefreshRequest request);
        
        /// <summary>
        /// Deletes subscription as specified with {subscribed} 
        /// </summary>
        /// <remarks>
        /// 
        ///             The subscription is cancelled by deleting the subscription context including the items that were part of the subscription.
        ///             After cancel subscriptions are no longer available and the client has to call subscribe to create a new subscription.
        ///             The client timed out the server subscription must advertise fault.
        ///           
        /// </remarks>
        [System.ServiceModel.OperationContractAttribute(Action="http://opcfoundation.org/webservices/XMLDA/1.0/SubscriptionCancel", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(float[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(int[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(uint[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(long[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(ulong[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(double[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(ushort[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(bool[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(string[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(System.DateTime[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(object[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(decimal[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(sbyte[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(short[]))]
        System.Threading.Tasks.Task<SubscriptionCancelResponse1> SubscriptionCancelAsync(SubscriptionCancelRequest request);
        
        /// <summary>
        /// Browse namespace and return results 
        /// </summary>
        /// <remarks>
        /// 
        ///             Browse is used to discover items in the server address space and returns the results according to "Return" options.
        ///             <see cref="browseFilter.all"/> - returns both branches and leafs.
        ///             <see cref="browseFilter.branch"/> - returns only branches that meet the specified pattern and properties. 
        ///             <see cref="browseFilter.item"/> - returns only leafs that meet the specified pattern and properties.
        ///             Optionally all subsequent branches can be traversed enabling browse and operations
        ///             upon a branch. The OPC server SHALL  automatically treat calls to read leafs by 
        ///             appending "." as a separator followed by the leaf name to the <paramref name="itemID"/>.
        ///       
        /// </remarks>
        [System.ServiceModel.OperationContractAttribute(Action="http://opcfoundation.org/webservices/XMLDA/1.0/Browse", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(float[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(int[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(uint[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(long[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(ulong[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(double[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(ushort[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(bool[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(string[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(System.DateTime[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(object[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(decimal[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(sbyte[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(short[]))]
        System.Threading.Tasks.Task<BrowseResponse1> BrowseAsync(BrowseRequest request);
        
        /// <summary>
        /// Return the properties associated with an item as specified by {itemID}
        /// </summary>
        /// <remarks>
        /// 
        ///             {itemPath} or {itemID} can be used to specify the item.  Either may be used individually; 
        ///             However,  if both {itemID} and {itemPath} are both specified, the {itemPath} is used 
        ///             to find the item
        ///         
        /// </remarks>
        [System.ServiceModel.OperationContractAttribute(Action="http://opcfoundation.org/webservices/XMLDA/1.0/GetProperties", ReplyAction="*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults=true)]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(float[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(int[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(uint[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(long[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(ulong[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(double[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(ushort[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(bool[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(string[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(System.DateTime[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(object[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(decimal[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(sbyte[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(short[]))]
        System.Threading.Tasks.Task<GetPropertiesResponse1> GetPropertiesAsync(GetPropertiesRequest request);
    }
}
