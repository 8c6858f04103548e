namespace EvreRen.OPC.Client.XMLDA.Proxy {
    using System.Xml.Serialization;

    /// <remarks/>
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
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
}
