/*
 * Exposes the XML-DA operations as SOAP web methods. Each method forwards its arguments unchanged
 * to one process-wide gateway and returns what that gateway returns. The gateway is created by the
 * first request that reads Gateway and is then shared by every later request. The attributes fix
 * the SOAP contract: document/literal and wrapped, with each action and wrapper element named in
 * the XML-DA namespace. This makes the parameter names and order part of the wire format.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Web.Services.Description;
using xmldanet.xmlda;

namespace opcxml
{
	/// <summary>
	/// The OPC XML-DA web service (OpcXmlDaServer.asmx): each XML-DA method is served by the
	/// gateway to the unit's OPC DA server (daGateway's default, BF315OPCProvider on 127.0.0.1).
	/// </summary>
	[WebService(Namespace=OpcXmlDaServer.NS, Name="Service")]
	[WebServiceBinding(Name="ServiceSoap", Namespace=OpcXmlDaServer.NS)]
	public class OpcXmlDaServer : WebService
	{
		/// <summary>
		/// A compile-time constant, because the class and method attributes need one.
		/// </summary>
		internal const string NS = Ns.XMLDA;

		/// <summary>
		/// Static, so the one gateway outlives the service instance that ASP.NET creates for each
		/// request.
		/// </summary>
		private static daGateway gateway = null;

		internal static daGateway Gateway
		{
			get
			{
				// The lock ensures that concurrent first requests create only one gateway. Every
				// read of Gateway takes the lock, not just the first.
				lock (typeof(OpcXmlDaServer))
				{
					if (gateway == null) gateway = new daGateway(null);
					return gateway;
				}
			}
		}

		/// <summary>
		/// The action and wrapper names are NS plus the method name. The return value is written as
		/// GetStatusResult and the out parameter as a Status element.
		/// </summary>
		[WebMethod]
		[SoapDocumentMethod(NS + "GetStatus", RequestNamespace=NS, ResponseNamespace=NS, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[return: XmlElement("GetStatusResult")]
		public ReplyBase GetStatus(string LocaleID, string ClientRequestHandle, out ServerStatus Status)
		{
			// Nothing is checked here, so null or empty arguments reach the gateway as they came.
			return Gateway.GetStatus(LocaleID, ClientRequestHandle, out Status);
		}

		/// <summary>
		/// XmlElement on the out array writes each error as its own Errors element, with no
		/// wrapping array element.
		/// </summary>
		[WebMethod]
		[SoapDocumentMethod(NS + "Read", RequestNamespace=NS, ResponseNamespace=NS, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[return: XmlElement("ReadResult")]
		public ReplyBase Read(RequestOptions Options, ReadRequestItemList ItemList, out ReplyItemList RItemList,
			[XmlElement("Errors")] out OPCError[] Errors)
		{
			return Gateway.Read(Options, ItemList, out RItemList, out Errors);
		}

		/// <summary>
		/// ReturnValuesOnReply is only passed on; whether values come back depends on the gateway.
		/// </summary>
		[WebMethod]
		[SoapDocumentMethod(NS + "Write", RequestNamespace=NS, ResponseNamespace=NS, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[return: XmlElement("WriteResult")]
		public ReplyBase Write(RequestOptions Options, WriteRequestItemList ItemList, bool ReturnValuesOnReply,
			out ReplyItemList RItemList, [XmlElement("Errors")] out OPCError[] Errors)
		{
			return Gateway.Write(Options, ItemList, ReturnValuesOnReply, out RItemList, out Errors);
		}

		/// <summary>
		/// ServerSubHandle goes back to the client, which names the subscription with it in later
		/// refresh and cancel calls.
		/// </summary>
		[WebMethod]
		[SoapDocumentMethod(NS + "Subscribe", RequestNamespace=NS, ResponseNamespace=NS, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[return: XmlElement("SubscribeResult")]
		public ReplyBase Subscribe(RequestOptions Options, SubscribeRequestItemList ItemList, bool ReturnValuesOnReply,
			int SubscriptionPingRate, out SubscribeReplyItemList RItemList, [XmlElement("Errors")] out OPCError[] Errors,
			out string ServerSubHandle)
		{
			return Gateway.Subscribe(Options, ItemList, ReturnValuesOnReply, SubscriptionPingRate, out RItemList,
				out Errors, out ServerSubHandle);
		}

		/// <summary>
		/// The handle arrays in and out, the reply lists and Errors are all written as repeated
		/// flat elements under the names given.
		/// </summary>
		[WebMethod]
		[SoapDocumentMethod(NS + "SubscriptionPolledRefresh", RequestNamespace=NS, ResponseNamespace=NS, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[return: XmlElement("SubscriptionPolledRefreshResult")]
		public ReplyBase SubscriptionPolledRefresh(RequestOptions Options, [XmlElement("ServerSubHandles")] string[] ServerSubHandles,
			DateTime HoldTime, bool HoldTimeSpecified, int WaitTime, bool ReturnAllItems,
			[XmlElement("InvalidServerSubHandles")] out string[] InvalidServerSubHandles,
			[XmlElement("RItemList")] out SubscribePolledRefreshReplyItemList[] RItemList,
			[XmlElement("Errors")] out OPCError[] Errors, out bool DataBufferOverflow)
		{
			return Gateway.SubscriptionPolledRefresh(Options, ServerSubHandles, HoldTime, HoldTimeSpecified, WaitTime,
				ReturnAllItems, out InvalidServerSubHandles, out RItemList, out Errors, out DataBufferOverflow);
		}

		/// <summary>
		/// Has no return value and so no Result element. The ref ClientRequestHandle travels in
		/// both the request and the response.
		/// </summary>
		[WebMethod]
		[SoapDocumentMethod(NS + "SubscriptionCancel", RequestNamespace=NS, ResponseNamespace=NS, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		public void SubscriptionCancel(string ServerSubHandle, ref string ClientRequestHandle)
		{
			Gateway.SubscriptionCancel(ServerSubHandle, ref ClientRequestHandle);
		}

		/// <summary>
		/// ContinuationPoint is ref, so it arrives from the request and the gateway's value is sent
		/// back. A client pages with it while MoreElements is true.
		/// </summary>
		[WebMethod]
		[SoapDocumentMethod(NS + "Browse", RequestNamespace=NS, ResponseNamespace=NS, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[return: XmlElement("BrowseResult")]
		public ReplyBase Browse([XmlElement("PropertyNames")] XmlQualifiedName[] PropertyNames, string LocaleID,
			string ClientRequestHandle, string ItemPath, string ItemName, ref string ContinuationPoint,
			int MaxElementsReturned, browseFilter BrowseFilter, string ElementNameFilter, string VendorFilter,
			bool ReturnAllProperties, bool ReturnPropertyValues, bool ReturnErrorText,
			[XmlElement("Elements")] out BrowseElement[] Elements, [XmlElement("Errors")] out OPCError[] Errors,
			out bool MoreElements)
		{
			return Gateway.Browse(PropertyNames, LocaleID, ClientRequestHandle, ItemPath, ItemName, ref ContinuationPoint,
				MaxElementsReturned, BrowseFilter, ElementNameFilter, VendorFilter, ReturnAllProperties,
				ReturnPropertyValues, ReturnErrorText, out Elements, out Errors, out MoreElements);
		}

		/// <summary>
		/// ItemIDs and PropertyNames are read as repeated flat elements, just as the property lists
		/// and errors are written.
		/// </summary>
		[WebMethod]
		[SoapDocumentMethod(NS + "GetProperties", RequestNamespace=NS, ResponseNamespace=NS, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[return: XmlElement("GetPropertiesResult")]
		public ReplyBase GetProperties([XmlElement("ItemIDs")] ItemIdentifier[] ItemIDs,
			[XmlElement("PropertyNames")] XmlQualifiedName[] PropertyNames, string LocaleID, string ClientRequestHandle,
			string ItemPath, bool ReturnAllProperties, bool ReturnPropertyValues, bool ReturnErrorText,
			[XmlElement("PropertyLists")] out PropertyReplyList[] PropertyLists, [XmlElement("Errors")] out OPCError[] Errors)
		{
			return Gateway.GetProperties(ItemIDs, PropertyNames, LocaleID, ClientRequestHandle, ItemPath,
				ReturnAllProperties, ReturnPropertyValues, ReturnErrorText, out PropertyLists, out Errors);
		}
	}
}
