/*
 * Defines the XML message types of the OPC XML-DA web service and a Service client that sends them
 * as SOAP over HTTP. Each operation has a blocking method that calls Invoke and a Begin/End pair
 * that splits the same call across BeginInvoke and EndInvoke. In both forms the framework returns
 * an object array, and each method casts its slots back into typed parameters. For most operations
 * slot 0 holds the ReplyBase header and the later slots hold the out and ref values in declaration
 * order. The data classes expose public fields whose attributes decide whether each value travels
 * as an XML attribute or as a child element. Paired Specified flags and DefaultValue markers
 * decide whether optional values are written at all.
 */
using System;
using System.ComponentModel;
using System.Xml.Serialization;

namespace EvreRen.OPC.Client.XMLDA.Proxy
{
	/// <summary>
	/// One entry of a Browse reply, read from the Elements array that Browse and EndBrowse cast out
	/// of result slot 2. The five scalar fields travel as XML attributes. Properties is written as
	/// repeated Properties elements directly under the entry, with no wrapping array element.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class BrowseElement
	{
		[System.Xml.Serialization.XmlAttribute()]
		public bool HasChildren;
		
		[System.Xml.Serialization.XmlAttribute()]
		public bool IsItem;
		
		[System.Xml.Serialization.XmlAttribute()]
		public string ItemName;
		
		[System.Xml.Serialization.XmlAttribute()]
		public string ItemPath;
		
		[System.Xml.Serialization.XmlAttribute()]
		public string Name;
		
		[System.Xml.Serialization.XmlElement("Properties")]
		public EvreRen.OPC.Client.XMLDA.Proxy.ItemProperty[] Properties;
	}

	/// <summary>
	/// Names one item for GetProperties, sent as the repeated ItemIDs elements. Both parts travel
	/// as attributes, and a null field is left out of the XML.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class ItemIdentifier
	{
		[System.Xml.Serialization.XmlAttribute()]
		public string ItemName;
		
		[System.Xml.Serialization.XmlAttribute()]
		public string ItemPath;
	}

	/// <summary>
	/// One property of an item, returned inside BrowseElement.Properties and
	/// PropertyReplyList.Properties. Name and ResultID are qualified names, so they serialize as
	/// prefix:local text bound to a namespace declaration.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class ItemProperty
	{
		[System.Xml.Serialization.XmlAttribute()]
		public string Description;
		
		[System.Xml.Serialization.XmlAttribute()]
		public string ItemName;
		
		[System.Xml.Serialization.XmlAttribute()]
		public string ItemPath;
		
		[System.Xml.Serialization.XmlAttribute()]
		public System.Xml.XmlQualifiedName Name;
		
		[System.Xml.Serialization.XmlAttribute()]
		public System.Xml.XmlQualifiedName ResultID;
		
		/// <summary>
		/// Value is typed object, so the serializer writes it as an element with an xsi:type naming
		/// its runtime type. Array values depend on the XmlInclude list on Service to be
		/// recognised.
		/// </summary>
		public object Value;
	}

	/// <summary>
	/// Carries one item's value in both directions: written in WriteRequestItemList.Items and read
	/// back in ReplyItemList, SubscribeItemValue and polled refresh lists. DiagnosticInfo, Quality
	/// and Value have no attribute marker and travel as child elements; the rest are attributes.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class ItemValue
	{
		[System.Xml.Serialization.XmlAttribute()]
		public string ClientItemHandle;

		public string DiagnosticInfo;
		
		[System.Xml.Serialization.XmlAttribute()]
		public string ItemName;
		
		[System.Xml.Serialization.XmlAttribute()]
		public string ItemPath;

		public EvreRen.OPC.Client.XMLDA.Proxy.OPCQuality Quality;
		
		[System.Xml.Serialization.XmlAttribute()]
		public System.Xml.XmlQualifiedName ResultID;
		
		/// <summary>
		/// Timestamp is a value type with no null state. The serializer writes it only while
		/// TimestampSpecified is true, and sets that flag when a reply carries the attribute. A
		/// write item left with the flag false sends no timestamp, whatever Timestamp holds.
		/// </summary>
		[System.Xml.Serialization.XmlAttribute()]
		public System.DateTime Timestamp;
		
		[System.Xml.Serialization.XmlIgnoreAttribute()]
		public bool TimestampSpecified;

		/// <summary>
		/// Like ItemProperty.Value, the runtime type picks the xsi:type written. A value read back
		/// arrives as the CLR type the serializer maps that xsi:type to, so an array of floats
		/// comes back as float[].
		/// </summary>
		public object Value;
		
		[System.Xml.Serialization.XmlAttribute()]
		public System.Xml.XmlQualifiedName ValueTypeQualifier;
	}

	/// <summary>
	/// Error entry returned in the Errors arrays of the replies. ID is a qualified-name attribute,
	/// and Text is a child element.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class OPCError
	{
		[System.Xml.Serialization.XmlAttribute()]
		public System.Xml.XmlQualifiedName ID;

		public string Text;
	}

	/// <summary>
	/// Quality of an ItemValue, serialized as three attributes on the Quality element.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class OPCQuality
	{
		/// <summary>
		/// The initializer and DefaultValue agree on good. A freshly built quality therefore writes
		/// no QualityField attribute, and a reply that omits it reads back as good.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute(EvreRen.OPC.Client.XMLDA.Proxy.qualityBits.good)]
		[System.Xml.Serialization.XmlAttribute()]
		public EvreRen.OPC.Client.XMLDA.Proxy.qualityBits QualityField = EvreRen.OPC.Client.XMLDA.Proxy.qualityBits.good;

		/// <summary>
		/// No initializer here, so the field starts at the enum's zero value. The attribute is
		/// omitted only while the field equals none.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute(EvreRen.OPC.Client.XMLDA.Proxy.limitBits.none)]
		[System.Xml.Serialization.XmlAttribute()]
		public EvreRen.OPC.Client.XMLDA.Proxy.limitBits LimitField;

		/// <summary>
		/// Omitted from the XML while it is 0, its declared default.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute(((byte)(0)))]
		[System.Xml.Serialization.XmlAttribute()]
		public byte VendorField;

		/// <summary>
		/// Reports only QualityField, so two qualities that differ only in limit or vendor bits
		/// print the same text.
		/// </summary>
		public override string ToString()
		{
			return QualityField.ToString();
		}
	}

	/// <summary>
	/// Properties for one item, returned by GetProperties as an array cast from result slot 1. As
	/// in BrowseElement, Properties is written as repeated elements with no wrapper.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class PropertyReplyList
	{
		[System.Xml.Serialization.XmlAttribute()]
		public string ItemName;
		
		[System.Xml.Serialization.XmlAttribute()]
		public string ItemPath;
		
		[System.Xml.Serialization.XmlElement("Properties")]
		public EvreRen.OPC.Client.XMLDA.Proxy.ItemProperty[] Properties;
		
		[System.Xml.Serialization.XmlAttribute()]
		public System.Xml.XmlQualifiedName ResultID;
	}

	/// <summary>
	/// One item in a Read request. MaxAge is sent only while MaxAgeSpecified is true. Otherwise the
	/// item carries no MaxAge attribute, and the list-level ReadRequestItemList.MaxAge, if
	/// specified, is the only age in the message.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class ReadRequestItem
	{
		[System.Xml.Serialization.XmlAttribute()]
		public string ClientItemHandle;

		[System.Xml.Serialization.XmlAttribute()]
		public string ItemName;
		
		[System.Xml.Serialization.XmlAttribute()]
		public string ItemPath;

		[System.Xml.Serialization.XmlAttribute()]
		public int MaxAge;
		
		[System.Xml.Serialization.XmlIgnoreAttribute()]
		public bool MaxAgeSpecified;

		[System.Xml.Serialization.XmlAttribute()]
		public System.Xml.XmlQualifiedName ReqType;
	}

	/// <summary>
	/// Request body of Read and BeginRead. List-level ItemPath, MaxAge and ReqType sit as
	/// attributes beside the repeated Items elements, with the same MaxAgeSpecified gate as each
	/// item.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class ReadRequestItemList
	{
		[System.Xml.Serialization.XmlAttribute()]
		public string ItemPath;
		
		[System.Xml.Serialization.XmlElement("Items")]
		public EvreRen.OPC.Client.XMLDA.Proxy.ReadRequestItem[] Items;

		[System.Xml.Serialization.XmlAttribute()]
		public int MaxAge;
		
		[System.Xml.Serialization.XmlIgnoreAttribute()]
		public bool MaxAgeSpecified;

		[System.Xml.Serialization.XmlAttribute()]
		public System.Xml.XmlQualifiedName ReqType;
	}

	/// <summary>
	/// Header returned in slot 0 by Browse, GetProperties, GetStatus, Read, Subscribe,
	/// SubscriptionPolledRefresh and Write, and by their End methods. RcvTime and ReplyTime have no
	/// Specified flag, so they are always written when serialized. If a reply lacks them they stay
	/// DateTime.MinValue.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class ReplyBase
	{
		[System.Xml.Serialization.XmlAttribute()]
		public string ClientRequestHandle;

		[System.Xml.Serialization.XmlAttribute()]
		public System.DateTime RcvTime;
		
		[System.Xml.Serialization.XmlAttribute()]
		public System.DateTime ReplyTime;
		
		[System.Xml.Serialization.XmlAttribute()]
		public string RevisedLocaleID;
		
		/// <summary>
		/// An enum attribute with no DefaultValue, so it is always written when this header is
		/// serialized.
		/// </summary>
		[System.Xml.Serialization.XmlAttribute()]
		public serverState ServerState;
	}

	/// <summary>
	/// Item values returned by Read and Write in slot 1. Items repeats directly under the list
	/// element.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class ReplyItemList
	{
		[System.Xml.Serialization.XmlElement("Items")]
		public EvreRen.OPC.Client.XMLDA.Proxy.ItemValue[] Items;
		
		[System.Xml.Serialization.XmlAttribute()]
		public string Reserved;
	}

	/// <summary>
	/// Common options passed first to Read, Subscribe, SubscriptionPolledRefresh and Write. Each
	/// flag's initializer matches its DefaultValue, so a new instance sends none of the five flag
	/// attributes. Only a flag changed away from its default is written.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class RequestOptions
	{
		[System.Xml.Serialization.XmlAttribute()]
		public string ClientRequestHandle;

		[System.Xml.Serialization.XmlAttribute()]
		public string LocaleID;
		
		/// <summary>
		/// RequestDeadline is sent only when RequestDeadlineSpecified is true. With the flag false,
		/// any deadline set here is dropped from the message.
		/// </summary>
		[System.Xml.Serialization.XmlAttribute()]
		public System.DateTime RequestDeadline;
		
		[System.Xml.Serialization.XmlIgnoreAttribute()]
		public bool RequestDeadlineSpecified;

		[System.Xml.Serialization.XmlAttribute()]
		[System.ComponentModel.DefaultValueAttribute(false)]
		public bool ReturnDiagnosticInfo = false;

		/// <summary>
		/// The only flag that defaults to true. Setting it false is what makes the attribute
		/// appear, as ReturnErrorText="false".
		/// </summary>
		[System.Xml.Serialization.XmlAttribute()]
		[System.ComponentModel.DefaultValueAttribute(true)]
		public bool ReturnErrorText = true;

		[System.Xml.Serialization.XmlAttribute()]
		[System.ComponentModel.DefaultValueAttribute(false)]
		public bool ReturnItemName = false;

		[System.Xml.Serialization.XmlAttribute()]
		[System.ComponentModel.DefaultValueAttribute(false)]
		public bool ReturnItemPath = false;

		[System.Xml.Serialization.XmlAttribute()]
		[System.ComponentModel.DefaultValueAttribute(false)]
		public bool ReturnItemTime = false;
	}

	/// <summary>
	/// Status body returned by GetStatus and EndGetStatus in slot 1. StartTime has no Specified
	/// flag and is always treated as present. StatusInfo and VendorInfo are child elements, and the
	/// two supported lists are repeated elements with no wrapper.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class ServerStatus
	{
		[System.Xml.Serialization.XmlAttribute()]
		public string ProductVersion;
		
		[System.Xml.Serialization.XmlAttribute()]
		public System.DateTime StartTime;
		
		public string StatusInfo;
		
		[System.Xml.Serialization.XmlElement("SupportedInterfaceVersions")]
		public EvreRen.OPC.Client.XMLDA.Proxy.interfaceVersion[] SupportedInterfaceVersions;
		
		[System.Xml.Serialization.XmlElement("SupportedLocaleIDs")]
		public string[] SupportedLocaleIDs;
		
		public string VendorInfo;
	}

	/// <summary>
	/// SOAP client for the XML-DA operations, built on SoapHttpClientProtocol, so Url, Credentials,
	/// PreAuthenticate and timeouts come from the base class. The XmlInclude list registers these
	/// array types. This lets object-typed Value fields holding arrays such as float[] or
	/// DateTime[] be written and read.
	/// </summary>
	[System.Diagnostics.DebuggerStepThroughAttribute()]
	[System.ComponentModel.DesignerCategoryAttribute("code")]
	[System.Web.Services.WebServiceBindingAttribute(Name="Service", Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	[System.Xml.Serialization.XmlIncludeAttribute(typeof(string[]))]
	[System.Xml.Serialization.XmlIncludeAttribute(typeof(float[]))]
	[System.Xml.Serialization.XmlIncludeAttribute(typeof(ulong[]))]
	[System.Xml.Serialization.XmlIncludeAttribute(typeof(ushort[]))]
	[System.Xml.Serialization.XmlIncludeAttribute(typeof(int[]))]
	[System.Xml.Serialization.XmlIncludeAttribute(typeof(short[]))]
	[System.Xml.Serialization.XmlIncludeAttribute(typeof(double[]))]
	[System.Xml.Serialization.XmlIncludeAttribute(typeof(long[]))]
	[System.Xml.Serialization.XmlIncludeAttribute(typeof(uint[]))]
	[System.Xml.Serialization.XmlIncludeAttribute(typeof(bool[]))]
	[System.Xml.Serialization.XmlIncludeAttribute(typeof(sbyte[]))]
	[System.Xml.Serialization.XmlIncludeAttribute(typeof(object[]))]
	[System.Xml.Serialization.XmlIncludeAttribute(typeof(decimal[]))]
	[System.Xml.Serialization.XmlIncludeAttribute(typeof(System.DateTime[]))]
	public class Service : System.Web.Services.Protocols.SoapHttpClientProtocol {
		
		/// <summary>
		/// Hooks every outgoing request. When PreAuthenticate is set, a Basic Authorization header
		/// goes on the request itself rather than waiting for a challenge. The header is Base64 of
		/// user:password in UTF-8. For example, user op with password pw encodes the bytes of
		/// op:pw, giving the header Basic b3A6cHc=.
		/// </summary>
		protected override System.Net.WebRequest GetWebRequest(System.Uri uri) {
			System.Net.HttpWebRequest webRequest = ((System.Net.HttpWebRequest)(base.GetWebRequest(uri)));
			if (this.PreAuthenticate == true) {
				// A single NetworkCredential answers for any URI and scheme. A CredentialCache
				// returns null when it holds no Basic entry matching this URI.
				System.Net.NetworkCredential netCred = this.Credentials.GetCredential(uri, "Basic");
				if ((netCred != null)) {
					byte[] credentialBuffer = new System.Text.UTF8Encoding().GetBytes(netCred.UserName + ":" + netCred.Password);
					webRequest.Headers["Authorization"] = "Basic " + System.Convert.ToBase64String(credentialBuffer);
				}
				else {
					// With PreAuthenticate on and no Basic credential found, the call throws here,
					// before anything is sent.
					throw new System.ApplicationException("No network credentials");
				}
			}
			// Without PreAuthenticate the request is returned unchanged, and authentication is
			// left to the base class.
			return webRequest;
		}

		/// <summary>
		/// Starts Browse without blocking. Values must go in the same order as the blocking Browse,
		/// because the framework finds that method by name and maps the array by position onto its
		/// parameters. ContinuationPoint is passed by value here and comes back through EndBrowse.
		/// </summary>
		public System.IAsyncResult BeginBrowse(System.Xml.XmlQualifiedName[] PropertyNames, string LocaleID, string ClientRequestHandle, string ItemPath, string ItemName, string ContinuationPoint, int MaxElementsReturned, EvreRen.OPC.Client.XMLDA.Proxy.browseFilter BrowseFilter, string ElementNameFilter, string VendorFilter, bool ReturnAllProperties, bool ReturnPropertyValues, bool ReturnErrorText, System.AsyncCallback callback, object asyncState) {
			return this.BeginInvoke("Browse", new object[] {
						PropertyNames,
						LocaleID,
						ClientRequestHandle,
						ItemPath,
						ItemName,
						ContinuationPoint,
						MaxElementsReturned,
						BrowseFilter,
						ElementNameFilter,
						VendorFilter,
						ReturnAllProperties,
						ReturnPropertyValues,
						ReturnErrorText}, callback, asyncState);
		}
		
		/// <summary>
		/// Starts GetProperties. The array follows the blocking GetProperties parameter order,
		/// whose metadata describes the message.
		/// </summary>
		public System.IAsyncResult BeginGetProperties(ItemIdentifier[] ItemIDs, System.Xml.XmlQualifiedName[] PropertyNames, string LocaleID, string ClientRequestHandle, string ItemPath, bool ReturnAllProperties, bool ReturnPropertyValues, bool ReturnErrorText, System.AsyncCallback callback, object asyncState) {
			return this.BeginInvoke("GetProperties", new object[] {
						ItemIDs,
						PropertyNames,
						LocaleID,
						ClientRequestHandle,
						ItemPath,
						ReturnAllProperties,
						ReturnPropertyValues,
						ReturnErrorText}, callback, asyncState);
		}
		
		/// <summary>
		/// Starts GetStatus; only the locale and client handle are sent.
		/// </summary>
		public System.IAsyncResult BeginGetStatus(string LocaleID, string ClientRequestHandle, System.AsyncCallback callback, object asyncState) {
			return this.BeginInvoke("GetStatus", new object[] {
						LocaleID,
						ClientRequestHandle}, callback, asyncState);
		}
		
		public System.IAsyncResult BeginRead(RequestOptions Options, ReadRequestItemList ItemList, System.AsyncCallback callback, object asyncState) {
			return this.BeginInvoke("Read", new object[] {
						Options,
						ItemList}, callback, asyncState);
		}
		
		/// <summary>
		/// Starts Subscribe. EndSubscribe later yields the RItemList, Errors and ServerSubHandle
		/// from this call.
		/// </summary>
		public System.IAsyncResult BeginSubscribe(RequestOptions Options, SubscribeRequestItemList ItemList, bool ReturnValuesOnReply, int SubscriptionPingRate, System.AsyncCallback callback, object asyncState) {
			return this.BeginInvoke("Subscribe", new object[] {
						Options,
						ItemList,
						ReturnValuesOnReply,
						SubscriptionPingRate}, callback, asyncState);
		}
		
		/// <summary>
		/// Starts SubscriptionCancel. ClientRequestHandle is sent here by value and returned by
		/// EndSubscriptionCancel.
		/// </summary>
		public System.IAsyncResult BeginSubscriptionCancel(string ServerSubHandle, string ClientRequestHandle, System.AsyncCallback callback, object asyncState) {
			return this.BeginInvoke("SubscriptionCancel", new object[] {
						ServerSubHandle,
						ClientRequestHandle}, callback, asyncState);
		}
		
		/// <summary>
		/// HoldTimeSpecified takes its own slot so the array lines up with the blocking method's
		/// six inputs.
		/// </summary>
		public System.IAsyncResult BeginSubscriptionPolledRefresh(RequestOptions Options, string[] ServerSubHandles, System.DateTime HoldTime, bool HoldTimeSpecified, int WaitTime, bool ReturnAllItems, System.AsyncCallback callback, object asyncState) {
			return this.BeginInvoke("SubscriptionPolledRefresh", new object[] {
						Options,
						ServerSubHandles,
						HoldTime,
						HoldTimeSpecified,
						WaitTime,
						ReturnAllItems}, callback, asyncState);
		}
		
		/// <summary>
		/// Starts Write. EndWrite returns the reply item list and errors.
		/// </summary>
		public System.IAsyncResult BeginWrite(RequestOptions Options, WriteRequestItemList ItemList, bool ReturnValuesOnReply, System.AsyncCallback callback, object asyncState) {
			return this.BeginInvoke("Write", new object[] {
						Options,
						ItemList,
						ReturnValuesOnReply}, callback, asyncState);
		}
		
		/// <summary>
		/// Blocking Browse. Invoke returns the ReplyBase in slot 0. Slots 1 to 4 hold
		/// ContinuationPoint, Elements, Errors and MoreElements, in the order of the ref and out
		/// parameters.
		/// </summary>
		[System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://opcfoundation.org/webservices/XMLDA/1.0/Browse", RequestNamespace="http://opcfoundation.org/webservices/XMLDA/1.0/", ResponseNamespace="http://opcfoundation.org/webservices/XMLDA/1.0/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
		public EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase Browse([System.Xml.Serialization.XmlElementAttribute("PropertyNames")] System.Xml.XmlQualifiedName[] PropertyNames, [System.Xml.Serialization.XmlAttributeAttribute()] string LocaleID, [System.Xml.Serialization.XmlAttributeAttribute()] string ClientRequestHandle, [System.Xml.Serialization.XmlAttributeAttribute()] string ItemPath, [System.Xml.Serialization.XmlAttributeAttribute()] string ItemName, [System.Xml.Serialization.XmlAttributeAttribute()] ref string ContinuationPoint, [System.Xml.Serialization.XmlAttributeAttribute()] int MaxElementsReturned, [System.Xml.Serialization.XmlAttributeAttribute()] EvreRen.OPC.Client.XMLDA.Proxy.browseFilter BrowseFilter, [System.Xml.Serialization.XmlAttributeAttribute()] string ElementNameFilter, [System.Xml.Serialization.XmlAttributeAttribute()] string VendorFilter, [System.Xml.Serialization.XmlAttributeAttribute()] bool ReturnAllProperties, [System.Xml.Serialization.XmlAttributeAttribute()] bool ReturnPropertyValues, [System.Xml.Serialization.XmlAttributeAttribute()] bool ReturnErrorText, [System.Xml.Serialization.XmlElementAttribute("Elements")] out EvreRen.OPC.Client.XMLDA.Proxy.BrowseElement[] Elements, [System.Xml.Serialization.XmlElementAttribute("Errors")] out EvreRen.OPC.Client.XMLDA.Proxy.OPCError[] Errors, [System.Xml.Serialization.XmlAttributeAttribute()] [System.ComponentModel.DefaultValueAttribute(false)] out bool MoreElements) {
			object[] results = this.Invoke("Browse", new object[] {
						PropertyNames,
						LocaleID,
						ClientRequestHandle,
						ItemPath,
						ItemName,
						ContinuationPoint,
						MaxElementsReturned,
						BrowseFilter,
						ElementNameFilter,
						VendorFilter,
						ReturnAllProperties,
						ReturnPropertyValues,
						ReturnErrorText});
			// The server's continuation point overwrites the caller's variable, so passing the
			// same variable into the next Browse sends it back. It reads as null when the reply
			// carries no such attribute.
			ContinuationPoint = ((string)(results[1]));
			Elements = ((EvreRen.OPC.Client.XMLDA.Proxy.BrowseElement[])(results[2]));
			Errors = ((EvreRen.OPC.Client.XMLDA.Proxy.OPCError[])(results[3]));
			// Unboxes the flag; a reply that omits MoreElements reads as false.
			MoreElements = ((bool)(results[4]));
			return ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase)(results[0]));
		}
		
		/// <summary>
		/// Completes BeginBrowse and must be given that call's IAsyncResult. It blocks until the
		/// reply arrives if it has not yet, then unpacks the same slots in the same order as
		/// Browse.
		/// </summary>
		public EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase EndBrowse(System.IAsyncResult asyncResult, out string ContinuationPoint, out EvreRen.OPC.Client.XMLDA.Proxy.BrowseElement[] Elements, out EvreRen.OPC.Client.XMLDA.Proxy.OPCError[] Errors, out bool MoreElements) {
			object[] results = this.EndInvoke(asyncResult);
			ContinuationPoint = ((string)(results[1]));
			Elements = ((EvreRen.OPC.Client.XMLDA.Proxy.BrowseElement[])(results[2]));
			Errors = ((EvreRen.OPC.Client.XMLDA.Proxy.OPCError[])(results[3]));
			MoreElements = ((bool)(results[4]));
			return ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase)(results[0]));
		}
		
		/// <summary>
		/// Completes BeginGetProperties: slot 1 holds the property lists and slot 2 the errors.
		/// </summary>
		public EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase EndGetProperties(System.IAsyncResult asyncResult, out EvreRen.OPC.Client.XMLDA.Proxy.PropertyReplyList[] PropertyLists, out EvreRen.OPC.Client.XMLDA.Proxy.OPCError[] Errors) {
			object[] results = this.EndInvoke(asyncResult);
			PropertyLists = ((EvreRen.OPC.Client.XMLDA.Proxy.PropertyReplyList[])(results[1]));
			Errors = ((EvreRen.OPC.Client.XMLDA.Proxy.OPCError[])(results[2]));
			return ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase)(results[0]));
		}
		
		/// <summary>
		/// Completes BeginGetStatus, taking the ServerStatus from slot 1.
		/// </summary>
		public EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase EndGetStatus(System.IAsyncResult asyncResult, out EvreRen.OPC.Client.XMLDA.Proxy.ServerStatus Status) {
			object[] results = this.EndInvoke(asyncResult);
			Status = ((EvreRen.OPC.Client.XMLDA.Proxy.ServerStatus)(results[1]));
			return ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase)(results[0]));
		}
		
		/// <summary>
		/// Completes BeginRead, with the reply item list in slot 1 and the errors in slot 2.
		/// </summary>
		public EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase EndRead(System.IAsyncResult asyncResult, out EvreRen.OPC.Client.XMLDA.Proxy.ReplyItemList RItemList, out EvreRen.OPC.Client.XMLDA.Proxy.OPCError[] Errors) {
			object[] results = this.EndInvoke(asyncResult);
			RItemList = ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyItemList)(results[1]));
			Errors = ((EvreRen.OPC.Client.XMLDA.Proxy.OPCError[])(results[2]));
			return ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase)(results[0]));
		}
		
		/// <summary>
		/// Completes BeginSubscribe. Slot 3 is the ServerSubHandle string returned as an attribute
		/// of the response.
		/// </summary>
		public EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase EndSubscribe(System.IAsyncResult asyncResult, out EvreRen.OPC.Client.XMLDA.Proxy.SubscribeReplyItemList RItemList, out EvreRen.OPC.Client.XMLDA.Proxy.OPCError[] Errors, out string ServerSubHandle) {
			object[] results = this.EndInvoke(asyncResult);
			RItemList = ((EvreRen.OPC.Client.XMLDA.Proxy.SubscribeReplyItemList)(results[1]));
			Errors = ((EvreRen.OPC.Client.XMLDA.Proxy.OPCError[])(results[2]));
			ServerSubHandle = ((string)(results[3]));
			return ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase)(results[0]));
		}
		
		/// <summary>
		/// SubscriptionCancel has no reply header, so slot 0 is the returned ClientRequestHandle
		/// rather than a ReplyBase.
		/// </summary>
		public void EndSubscriptionCancel(System.IAsyncResult asyncResult, out string ClientRequestHandle) {
			object[] results = this.EndInvoke(asyncResult);
			ClientRequestHandle = ((string)(results[0]));
		}
		
		/// <summary>
		/// The slot order InvalidServerSubHandles, RItemList, Errors, DataBufferOverflow matches
		/// the blocking SubscriptionPolledRefresh.
		/// </summary>
		public EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase EndSubscriptionPolledRefresh(System.IAsyncResult asyncResult, out string[] InvalidServerSubHandles, out EvreRen.OPC.Client.XMLDA.Proxy.SubscribePolledRefreshReplyItemList[] RItemList, out EvreRen.OPC.Client.XMLDA.Proxy.OPCError[] Errors, out bool DataBufferOverflow) {
			object[] results = this.EndInvoke(asyncResult);
			InvalidServerSubHandles = ((string[])(results[1]));
			RItemList = ((EvreRen.OPC.Client.XMLDA.Proxy.SubscribePolledRefreshReplyItemList[])(results[2]));
			Errors = ((EvreRen.OPC.Client.XMLDA.Proxy.OPCError[])(results[3]));
			DataBufferOverflow = ((bool)(results[4]));
			return ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase)(results[0]));
		}
		
		/// <summary>
		/// Completes BeginWrite with the same slot layout as Read.
		/// </summary>
		public EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase EndWrite(System.IAsyncResult asyncResult, out EvreRen.OPC.Client.XMLDA.Proxy.ReplyItemList RItemList, out EvreRen.OPC.Client.XMLDA.Proxy.OPCError[] Errors) {
			object[] results = this.EndInvoke(asyncResult);
			RItemList = ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyItemList)(results[1]));
			Errors = ((EvreRen.OPC.Client.XMLDA.Proxy.OPCError[])(results[2]));
			return ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase)(results[0]));
		}
		
		/// <summary>
		/// ItemIDs and PropertyNames go as repeated elements, and the rest as attributes of the
		/// request element. Slot 1 holds the PropertyReplyList array and slot 2 the errors.
		/// </summary>
		[System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://opcfoundation.org/webservices/XMLDA/1.0/GetProperties", RequestNamespace="http://opcfoundation.org/webservices/XMLDA/1.0/", ResponseNamespace="http://opcfoundation.org/webservices/XMLDA/1.0/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
		public EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase GetProperties([System.Xml.Serialization.XmlElementAttribute("ItemIDs")] ItemIdentifier[] ItemIDs, [System.Xml.Serialization.XmlElementAttribute("PropertyNames")] System.Xml.XmlQualifiedName[] PropertyNames, [System.Xml.Serialization.XmlAttributeAttribute()] string LocaleID, [System.Xml.Serialization.XmlAttributeAttribute()] string ClientRequestHandle, [System.Xml.Serialization.XmlAttributeAttribute()] string ItemPath, [System.Xml.Serialization.XmlAttributeAttribute()] bool ReturnAllProperties, [System.Xml.Serialization.XmlAttributeAttribute()] bool ReturnPropertyValues, [System.Xml.Serialization.XmlAttributeAttribute()] bool ReturnErrorText, [System.Xml.Serialization.XmlElementAttribute("PropertyLists")] out EvreRen.OPC.Client.XMLDA.Proxy.PropertyReplyList[] PropertyLists, [System.Xml.Serialization.XmlElementAttribute("Errors")] out EvreRen.OPC.Client.XMLDA.Proxy.OPCError[] Errors) {
			object[] results = this.Invoke("GetProperties", new object[] {
						ItemIDs,
						PropertyNames,
						LocaleID,
						ClientRequestHandle,
						ItemPath,
						ReturnAllProperties,
						ReturnPropertyValues,
						ReturnErrorText});
			PropertyLists = ((EvreRen.OPC.Client.XMLDA.Proxy.PropertyReplyList[])(results[1]));
			Errors = ((EvreRen.OPC.Client.XMLDA.Proxy.OPCError[])(results[2]));
			return ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase)(results[0]));
		}
		
		/// <summary>
		/// Sends only the locale and client handle as attributes; slot 1 carries the ServerStatus.
		/// </summary>
		[System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://opcfoundation.org/webservices/XMLDA/1.0/GetStatus", RequestNamespace="http://opcfoundation.org/webservices/XMLDA/1.0/", ResponseNamespace="http://opcfoundation.org/webservices/XMLDA/1.0/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
		public EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase GetStatus([System.Xml.Serialization.XmlAttributeAttribute()] string LocaleID, [System.Xml.Serialization.XmlAttributeAttribute()] string ClientRequestHandle, out EvreRen.OPC.Client.XMLDA.Proxy.ServerStatus Status) {
			object[] results = this.Invoke("GetStatus", new object[] {
						LocaleID,
						ClientRequestHandle});
			Status = ((EvreRen.OPC.Client.XMLDA.Proxy.ServerStatus)(results[1]));
			return ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase)(results[0]));
		}
		
		/// <summary>
		/// Options and ItemList have no attribute marker, so each becomes a child element named
		/// after its parameter. RItemList comes back in slot 1 and Errors in slot 2.
		/// </summary>
		[System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://opcfoundation.org/webservices/XMLDA/1.0/Read", RequestNamespace="http://opcfoundation.org/webservices/XMLDA/1.0/", ResponseNamespace="http://opcfoundation.org/webservices/XMLDA/1.0/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
		public EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase Read(RequestOptions Options, ReadRequestItemList ItemList, out EvreRen.OPC.Client.XMLDA.Proxy.ReplyItemList RItemList, [System.Xml.Serialization.XmlElementAttribute("Errors")] out EvreRen.OPC.Client.XMLDA.Proxy.OPCError[] Errors) {
			object[] results = this.Invoke("Read", new object[] {
						Options,
						ItemList});
			RItemList = ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyItemList)(results[1]));
			Errors = ((EvreRen.OPC.Client.XMLDA.Proxy.OPCError[])(results[2]));
			return ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase)(results[0]));
		}
		
		/// <summary>
		/// ReturnValuesOnReply and SubscriptionPingRate travel as attributes. Slot 3 returns
		/// ServerSubHandle, which is also an attribute of the response.
		/// </summary>
		[System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://opcfoundation.org/webservices/XMLDA/1.0/Subscribe", RequestNamespace="http://opcfoundation.org/webservices/XMLDA/1.0/", ResponseNamespace="http://opcfoundation.org/webservices/XMLDA/1.0/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
		public EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase Subscribe(RequestOptions Options, SubscribeRequestItemList ItemList, [System.Xml.Serialization.XmlAttributeAttribute()] bool ReturnValuesOnReply, [System.Xml.Serialization.XmlAttributeAttribute()] int SubscriptionPingRate, out EvreRen.OPC.Client.XMLDA.Proxy.SubscribeReplyItemList RItemList, [System.Xml.Serialization.XmlElementAttribute("Errors")] out EvreRen.OPC.Client.XMLDA.Proxy.OPCError[] Errors, [System.Xml.Serialization.XmlAttributeAttribute()] out string ServerSubHandle) {
			object[] results = this.Invoke("Subscribe", new object[] {
						Options,
						ItemList,
						ReturnValuesOnReply,
						SubscriptionPingRate});
			RItemList = ((EvreRen.OPC.Client.XMLDA.Proxy.SubscribeReplyItemList)(results[1]));
			Errors = ((EvreRen.OPC.Client.XMLDA.Proxy.OPCError[])(results[2]));
			ServerSubHandle = ((string)(results[3]));
			return ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase)(results[0]));
		}
		
		/// <summary>
		/// ClientRequestHandle is ref: it is sent with the request and then replaced by the value
		/// the response carries in slot 0.
		/// </summary>
		[System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://opcfoundation.org/webservices/XMLDA/1.0/SubscriptionCancel", RequestNamespace="http://opcfoundation.org/webservices/XMLDA/1.0/", ResponseNamespace="http://opcfoundation.org/webservices/XMLDA/1.0/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
		public void SubscriptionCancel([System.Xml.Serialization.XmlAttributeAttribute()] string ServerSubHandle, [System.Xml.Serialization.XmlAttributeAttribute()] ref string ClientRequestHandle) {
			object[] results = this.Invoke("SubscriptionCancel", new object[] {
						ServerSubHandle,
						ClientRequestHandle});
			ClientRequestHandle = ((string)(results[0]));
		}
		
		/// <summary>
		/// HoldTimeSpecified is excluded from the XML and pairs with HoldTime through the
		/// serializer's Specified naming, so HoldTime is sent only while the flag is true.
		/// ServerSubHandles and the outputs InvalidServerSubHandles, RItemList and Errors travel as
		/// repeated elements.
		/// </summary>
		[System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://opcfoundation.org/webservices/XMLDA/1.0/SubscriptionPolledRefresh", RequestNamespace="http://opcfoundation.org/webservices/XMLDA/1.0/", ResponseNamespace="http://opcfoundation.org/webservices/XMLDA/1.0/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
		public EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase SubscriptionPolledRefresh(RequestOptions Options, [System.Xml.Serialization.XmlElementAttribute("ServerSubHandles")] string[] ServerSubHandles, [System.Xml.Serialization.XmlAttributeAttribute()] System.DateTime HoldTime, [System.Xml.Serialization.XmlIgnoreAttribute()] [System.Xml.Serialization.XmlAttributeAttribute()] bool HoldTimeSpecified, [System.Xml.Serialization.XmlAttributeAttribute()] int WaitTime, [System.Xml.Serialization.XmlAttributeAttribute()] bool ReturnAllItems, [System.Xml.Serialization.XmlElementAttribute("InvalidServerSubHandles")] out string[] InvalidServerSubHandles, [System.Xml.Serialization.XmlElementAttribute("RItemList")] out EvreRen.OPC.Client.XMLDA.Proxy.SubscribePolledRefreshReplyItemList[] RItemList, [System.Xml.Serialization.XmlElementAttribute("Errors")] out EvreRen.OPC.Client.XMLDA.Proxy.OPCError[] Errors, [System.Xml.Serialization.XmlAttributeAttribute()] [System.ComponentModel.DefaultValueAttribute(false)] out bool DataBufferOverflow) {
			object[] results = this.Invoke("SubscriptionPolledRefresh", new object[] {
						Options,
						ServerSubHandles,
						HoldTime,
						HoldTimeSpecified,
						WaitTime,
						ReturnAllItems});
			InvalidServerSubHandles = ((string[])(results[1]));
			RItemList = ((EvreRen.OPC.Client.XMLDA.Proxy.SubscribePolledRefreshReplyItemList[])(results[2]));
			Errors = ((EvreRen.OPC.Client.XMLDA.Proxy.OPCError[])(results[3]));
			// Unboxed from slot 4; like MoreElements, it reads as false when the reply omits it.
			DataBufferOverflow = ((bool)(results[4]));
			return ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase)(results[0]));
		}
		
		/// <summary>
		/// Each ItemValue in ItemList is written with its Value's runtime type as xsi:type. Slot 1
		/// holds the reply item list and slot 2 the errors.
		/// </summary>
		[System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://opcfoundation.org/webservices/XMLDA/1.0/Write", RequestNamespace="http://opcfoundation.org/webservices/XMLDA/1.0/", ResponseNamespace="http://opcfoundation.org/webservices/XMLDA/1.0/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
		public EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase Write(RequestOptions Options, WriteRequestItemList ItemList, [System.Xml.Serialization.XmlAttributeAttribute()] bool ReturnValuesOnReply, out EvreRen.OPC.Client.XMLDA.Proxy.ReplyItemList RItemList, [System.Xml.Serialization.XmlElementAttribute("Errors")] out EvreRen.OPC.Client.XMLDA.Proxy.OPCError[] Errors) {
			object[] results = this.Invoke("Write", new object[] {
						Options,
						ItemList,
						ReturnValuesOnReply});
			RItemList = ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyItemList)(results[1]));
			Errors = ((EvreRen.OPC.Client.XMLDA.Proxy.OPCError[])(results[2]));
			return ((EvreRen.OPC.Client.XMLDA.Proxy.ReplyBase)(results[0]));
		}
	}

	/// <summary>
	/// Wraps an ItemValue returned by Subscribe together with a revised sampling rate. When the
	/// reply omits the rate attribute, RevisedSamplingRateSpecified stays false and the rate stays
	/// 0. Check the flag before using the rate.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class SubscribeItemValue
	{
		public ItemValue ItemValue;
		
		[System.Xml.Serialization.XmlAttribute()]
		public int RevisedSamplingRate;
		
		[System.Xml.Serialization.XmlIgnoreAttribute()]
		public bool RevisedSamplingRateSpecified;
	}

	/// <summary>
	/// Values for one subscription in a polled refresh reply, tagged by SubscriptionHandle. Its
	/// items are plain ItemValue entries with no revised rate.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class SubscribePolledRefreshReplyItemList
	{
		[System.Xml.Serialization.XmlElement("Items")]
		public ItemValue[] Items;

		[System.Xml.Serialization.XmlAttribute()]
		public string SubscriptionHandle;
	}

	/// <summary>
	/// Subscribe reply list. It carries a list-level revised rate under the same Specified rule as
	/// each SubscribeItemValue.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class SubscribeReplyItemList
	{
		
		[System.Xml.Serialization.XmlElement("Items")]
		public SubscribeItemValue[] Items;
		
		[System.Xml.Serialization.XmlAttribute()]
		public int RevisedSamplingRate;
		
		[System.Xml.Serialization.XmlIgnoreAttribute()]
		public bool RevisedSamplingRateSpecified;
	}

	/// <summary>
	/// One item to subscribe. Deadband, EnableBuffering and RequestedSamplingRate are each sent
	/// only while its Specified flag is true. For example, Deadband set to 5 without
	/// DeadbandSpecified sends no Deadband attribute. Any list-level deadband in
	/// SubscribeRequestItemList is then the only one in the message.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class SubscribeRequestItem
	{
		[System.Xml.Serialization.XmlAttribute()]
		public string ClientItemHandle;
		
		[System.Xml.Serialization.XmlAttribute()]
		public float Deadband;
		
		[System.Xml.Serialization.XmlIgnoreAttribute()]
		public bool DeadbandSpecified;

		[System.Xml.Serialization.XmlAttribute()]
		public bool EnableBuffering;
		
		[System.Xml.Serialization.XmlIgnoreAttribute()]
		public bool EnableBufferingSpecified;

		[System.Xml.Serialization.XmlAttribute()]
		public string ItemName;
		
		[System.Xml.Serialization.XmlAttribute()]
		public string ItemPath;
		
		[System.Xml.Serialization.XmlAttribute()]
		public System.Xml.XmlQualifiedName ReqType;
		
		[System.Xml.Serialization.XmlAttribute()]
		public int RequestedSamplingRate;
		
		[System.Xml.Serialization.XmlIgnoreAttribute()]
		public bool RequestedSamplingRateSpecified;
	}

	/// <summary>
	/// Subscribe request body. Its optional list-level values follow the same three Specified gates
	/// as each item.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class SubscribeRequestItemList
	{
		[System.Xml.Serialization.XmlAttribute()]
		public float Deadband;
		
		[System.Xml.Serialization.XmlIgnoreAttribute()]
		public bool DeadbandSpecified;

		[System.Xml.Serialization.XmlAttribute()]
		public bool EnableBuffering;
		
		[System.Xml.Serialization.XmlIgnoreAttribute()]
		public bool EnableBufferingSpecified;

		[System.Xml.Serialization.XmlAttribute()]
		public string ItemPath;
		
		[System.Xml.Serialization.XmlElement("Items")]
		public SubscribeRequestItem[] Items;
		
		[System.Xml.Serialization.XmlAttribute()]
		public System.Xml.XmlQualifiedName ReqType;
		
		[System.Xml.Serialization.XmlAttribute()]
		public int RequestedSamplingRate;
		
		[System.Xml.Serialization.XmlIgnoreAttribute()]
		public bool RequestedSamplingRateSpecified;
	}

	/// <summary>
	/// Write request body: a list-level ItemPath attribute with ItemValue entries as repeated Items
	/// elements.
	/// </summary>
	[System.Xml.Serialization.XmlType(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class WriteRequestItemList
	{
		[System.Xml.Serialization.XmlAttribute()]
		public string ItemPath;
		
		[System.Xml.Serialization.XmlElement("Items")]
		public ItemValue[] Items;
	}
}
