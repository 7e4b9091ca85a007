/*
 * Declares the OPC XML-DA message classes and enums that XmlSerializer maps to and from the SOAP
 * bodies, plus the delegate shapes for in-process asynchronous calls. Every type uses the
 * namespace in Ns.XMLDA. Public fields become elements unless they are marked XmlAttribute.
 * Optional value-type attributes come with an XmlIgnore companion ending in Specified, and
 * DefaultValue marks values the serializer leaves out.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using System.ComponentModel;

namespace xmldanet.xmlda
{
	// The OPC XML-DA 1.0 data types (namespace http://opcfoundation.org/webservices/XMLDA/1.0/),
	// as the web reference and the gateway exchange them.

	[XmlType(Namespace=Ns.XMLDA)]
	public class RequestOptions
	{
		/// <summary>
		/// XmlSerializer omits the attribute when the value equals DefaultValue and does not apply
		/// DefaultValue on read. The initializer sets true to match, so an absent attribute reads
		/// back as true.
		/// </summary>
		[XmlAttribute()][DefaultValue(true)]
		public bool ReturnErrorText = true;

		[XmlAttribute()][DefaultValue(false)]
		public bool ReturnDiagnosticInfo;

		[XmlAttribute()][DefaultValue(false)]
		public bool ReturnItemTime;

		[XmlAttribute()][DefaultValue(false)]
		public bool ReturnItemPath;

		[XmlAttribute()][DefaultValue(false)]
		public bool ReturnItemName;

		[XmlAttribute()]
		public DateTime RequestDeadline;

		/// <summary>
		/// A DateTime cannot be null, so RequestDeadline is written only when this flag is true. On
		/// read the serializer sets the flag when the attribute is present.
		/// </summary>
		[XmlIgnore()]
		public bool RequestDeadlineSpecified;

		[XmlAttribute()]
		public string ClientRequestHandle;

		[XmlAttribute()]
		public string LocaleID;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public class ReplyBase
	{
		[XmlAttribute()]
		public DateTime RcvTime;

		[XmlAttribute()]
		public DateTime ReplyTime;

		[XmlAttribute()]
		public string ClientRequestHandle;

		[XmlAttribute()]
		public string RevisedLocaleID;

		[XmlAttribute()]
		public serverState ServerState;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public enum serverState
	{
		/// <summary>
		/// Member names are the wire values, so serverState.commFault travels as "commFault".
		/// Renaming a member breaks parsing of replies that use it; reordering changes only the
		/// numeric values.
		/// </summary>
		running,
		failed,
		noConfig,
		suspended,
		test,
		commFault,
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public class ServerStatus
	{
		public string StatusInfo;

		public string VendorInfo;

		[XmlElement("SupportedLocaleIDs")]
		public string[] SupportedLocaleIDs;

		[XmlElement("SupportedInterfaceVersions")]
		public interfaceVersion[] SupportedInterfaceVersions;

		[XmlAttribute()]
		public DateTime StartTime;

		[XmlAttribute()]
		public string ProductVersion;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public enum interfaceVersion
	{
		XML_DA_Version_1_0,
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public class ReadRequestItemList
	{
		[XmlElement("Items")]
		public ReadRequestItem[] Items;

		[XmlAttribute()]
		public string ItemPath;

		[XmlAttribute()]
		public XmlQualifiedName ReqType;

		[XmlAttribute()]
		public int MaxAge;

		/// <summary>
		/// MaxAge is written only when this flag is true, so an untouched 0 is never sent as a real
		/// age.
		/// </summary>
		[XmlIgnore()]
		public bool MaxAgeSpecified;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public class ReadRequestItem
	{
		[XmlAttribute()]
		public string ItemPath;

		[XmlAttribute()]
		public XmlQualifiedName ReqType;

		[XmlAttribute()]
		public string ItemName;

		[XmlAttribute()]
		public string ClientItemHandle;

		[XmlAttribute()]
		public int MaxAge;

		[XmlIgnore()]
		public bool MaxAgeSpecified;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public class ReplyItemList
	{
		[XmlElement("Items")]
		public ItemValue[] Items;

		[XmlAttribute()]
		public string Reserved;
	}

	/// <summary>
	/// Value is typed object, so the serializer writes an xsi:type and handles only types it knows
	/// in advance. These includes register the listed array types and OPCQuality; a value of an
	/// array type not listed here cannot be serialized.
	/// </summary>
	[XmlType(Namespace=Ns.XMLDA)]
	[XmlInclude(typeof(OPCQuality))]
	[XmlInclude(typeof(float[]))]
	[XmlInclude(typeof(double[]))]
	[XmlInclude(typeof(int[]))]
	[XmlInclude(typeof(short[]))]
	[XmlInclude(typeof(bool[]))]
	[XmlInclude(typeof(string[]))]
	public class ItemValue
	{
		public string DiagnosticInfo;

		public object Value;

		public OPCQuality Quality;

		[XmlAttribute()]
		public XmlQualifiedName ValueTypeQualifier;

		[XmlAttribute()]
		public string ItemPath;

		[XmlAttribute()]
		public string ItemName;

		[XmlAttribute()]
		public string ClientItemHandle;

		[XmlAttribute()]
		public DateTime Timestamp;

		/// <summary>
		/// Set by the serializer when the attribute is present in a reply, so check it before using
		/// Timestamp, which otherwise keeps its default.
		/// </summary>
		[XmlIgnore()]
		public bool TimestampSpecified;

		/// <summary>
		/// Null on plain success. Otherwise it is a qualified result code that can be matched
		/// against the ID of an OPCError in the reply's Errors array.
		/// </summary>
		[XmlAttribute()]
		public XmlQualifiedName ResultID;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public class OPCQuality
	{
		/// <summary>
		/// The initializers match the DefaultValue attributes, so a good quality with no limit and
		/// vendor byte 0 serializes with no attributes, and an element without attributes reads
		/// back as good.
		/// </summary>
		[XmlAttribute()][DefaultValue(qualityBits.good)]
		public qualityBits QualityField = qualityBits.good;

		[XmlAttribute()][DefaultValue(limitBits.none)]
		public limitBits LimitField = limitBits.none;

		[XmlAttribute()][DefaultValue(typeof(byte), "0")]
		public byte VendorField = 0;

		public override string ToString()
		{
			// Only the quality part is rendered, for example "badCommFailure"; LimitField and
			// VendorField do not appear.
			return QualityField.ToString();
		}
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public enum qualityBits
	{
		bad,
		badConfigurationError,
		badNotConnected,
		badDeviceFailure,
		badSensorFailure,
		badLastKnownValue,
		badCommFailure,
		badOutOfService,
		badWaitingForInitialData,
		uncertain,
		uncertainLastUsableValue,
		uncertainSensorNotAccurate,
		uncertainEUExceeded,
		uncertainSubNormal,
		good,
		goodLocalOverride,
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public enum limitBits
	{
		none,
		low,
		high,
		constant,
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public class OPCError
	{
		public string Text;

		[XmlAttribute()]
		public XmlQualifiedName ID;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public class WriteRequestItemList
	{
		[XmlElement("Items")]
		public ItemValue[] Items;

		[XmlAttribute()]
		public string ItemPath;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public class SubscribeRequestItemList
	{
		[XmlElement("Items")]
		public SubscribeRequestItem[] Items;

		[XmlAttribute()]
		public string ItemPath;

		[XmlAttribute()]
		public XmlQualifiedName ReqType;

		/// <summary>
		/// The list-level Deadband, sampling rate and buffering each have a Specified flag, and
		/// flags left false keep those attributes out of the message. Under the standard, the
		/// same-named fields on SubscribeRequestItem override the list values.
		/// </summary>
		[XmlAttribute()]
		public float Deadband;

		[XmlIgnore()]
		public bool DeadbandSpecified;

		[XmlAttribute()]
		public int RequestedSamplingRate;

		[XmlIgnore()]
		public bool RequestedSamplingRateSpecified;

		[XmlAttribute()]
		public bool EnableBuffering;

		[XmlIgnore()]
		public bool EnableBufferingSpecified;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public class SubscribeRequestItem
	{
		[XmlAttribute()]
		public string ItemPath;

		[XmlAttribute()]
		public XmlQualifiedName ReqType;

		[XmlAttribute()]
		public string ItemName;

		[XmlAttribute()]
		public string ClientItemHandle;

		[XmlAttribute()]
		public float Deadband;

		[XmlIgnore()]
		public bool DeadbandSpecified;

		[XmlAttribute()]
		public int RequestedSamplingRate;

		[XmlIgnore()]
		public bool RequestedSamplingRateSpecified;

		[XmlAttribute()]
		public bool EnableBuffering;

		[XmlIgnore()]
		public bool EnableBufferingSpecified;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public class SubscribeReplyItemList
	{
		[XmlElement("Items")]
		public SubscribeItemValue[] Items;

		[XmlAttribute()]
		public int RevisedSamplingRate;

		[XmlIgnore()]
		public bool RevisedSamplingRateSpecified;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public class SubscribeItemValue
	{
		public ItemValue ItemValue;

		[XmlAttribute()]
		public int RevisedSamplingRate;

		[XmlIgnore()]
		public bool RevisedSamplingRateSpecified;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public class SubscribePolledRefreshReplyItemList
	{
		[XmlElement("Items")]
		public ItemValue[] Items;

		/// <summary>
		/// Tells which of the ServerSubHandles passed to SubscriptionPolledRefresh these items
		/// belong to, since one poll can cover several subscriptions.
		/// </summary>
		[XmlAttribute()]
		public string SubscriptionHandle;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public class ItemIdentifier
	{
		[XmlAttribute()]
		public string ItemPath;

		[XmlAttribute()]
		public string ItemName;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public class PropertyReplyList
	{
		[XmlElement("Properties")]
		public ItemProperty[] Properties;

		[XmlAttribute()]
		public string ItemPath;

		[XmlAttribute()]
		public string ItemName;

		[XmlAttribute()]
		public XmlQualifiedName ResultID;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	[XmlInclude(typeof(OPCQuality))]
	public class ItemProperty
	{
		public object Value;

		[XmlAttribute()]
		public XmlQualifiedName Name;

		[XmlAttribute()]
		public string Description;

		[XmlAttribute()]
		public string ItemPath;

		[XmlAttribute()]
		public string ItemName;

		[XmlAttribute()]
		public XmlQualifiedName ResultID;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public class BrowseElement
	{
		[XmlElement("Properties")]
		public ItemProperty[] Properties;

		[XmlAttribute()]
		public string Name;

		[XmlAttribute()]
		public string ItemPath;

		[XmlAttribute()]
		public string ItemName;

		[XmlAttribute()]
		public bool IsItem;

		[XmlAttribute()]
		public bool HasChildren;
	}

	[XmlType(Namespace=Ns.XMLDA)]
	public enum browseFilter
	{
		all,
		branch,
		item,
	}

	internal class Ns
	{
		/// <summary>
		/// Used by every XmlType and by the proxy, where it prefixes each SOAPAction; a different
		/// value would not match the messages of standard XML-DA servers.
		/// </summary>
		internal const string XMLDA = "http://opcfoundation.org/webservices/XMLDA/1.0/";
	}

	// The asynchronous (in process) call shapes of the XML-DA methods, see Asynchronous.cs.
	public delegate ReplyBase aGetStatus(string LocaleID, string ClientRequestHandle, out ServerStatus Status);

	/// <summary>
	/// Each delegate mirrors the synchronous method of the same name, so its EndInvoke returns the
	/// out values in signature order. The proxy's End methods recognize in-process results by
	/// casting AsyncDelegate to these types.
	/// </summary>
	public delegate ReplyBase aRead(RequestOptions Options, ReadRequestItemList ItemList,
		out ReplyItemList RItemList, out OPCError[] Errors);

	public delegate ReplyBase aWrite(RequestOptions Options, WriteRequestItemList ItemList, bool ReturnValuesOnReply,
		out ReplyItemList RItemList, out OPCError[] Errors);

	public delegate ReplyBase aSubscribe(RequestOptions Options, SubscribeRequestItemList ItemList,
		bool ReturnValuesOnReply, int SubscriptionPingRate,
		out SubscribeReplyItemList RItemList, out OPCError[] Errors, out string ServerSubHandle);

	public delegate void aSubscriptionCancel(string ServerSubHandle, ref string ClientRequestHandle);

	public delegate ReplyBase aSubscriptionPolledRefresh(RequestOptions Options, string[] ServerSubHandles,
		DateTime HoldTime, bool HoldTimeSpecified, int WaitTime, bool ReturnAllItems,
		out string[] InvalidServerSubHandles, out SubscribePolledRefreshReplyItemList[] RItemList,
		out OPCError[] Errors, out bool DataBufferOverflow);
}
