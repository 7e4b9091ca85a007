/*
 * Routes every OPC XML-DA call either to a SOAP web service or to an in-process gateway, chosen by
 * the URL scheme. Each synchronous method checks IsHttp: for an http: URL it calls the base Invoke
 * and unpacks the returned object array, otherwise it forwards the same arguments to the gateway
 * cached for the URL. Begin methods split the same way, and End methods pick the route from the
 * kind of IAsyncResult rather than from the URL. Gateways sit in a static table shared by all
 * instances, so settings made on one client reach every client with the same base URL.
 */
using System;
using System.Collections;
using System.Xml;
using System.Xml.Serialization;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Web.Services.Description;
using System.Runtime.Remoting.Messaging;

namespace xmldanet.xmlda
{
	/// <summary>
	/// Client of an OPC XML-DA server. An http: URL is served over SOAP 1.1 (document/literal) by
	/// this proxy; any other URL (for example opcda://host/BF315OPCProvider) goes in process to the
	/// XML-DA to OPC DA gateway (opcxml.daGateway) through the Async* classes.
	/// </summary>
	[WebServiceBinding(Name="ServiceSoap", Namespace=Ns.XMLDA)]
	[XmlInclude(typeof(ReplyBase))]
	public class OpcXmlDA : SoapHttpClientProtocol
	{
		/// <summary>
		/// Shorthand for the attribute arguments below, where NS plus a method name forms the
		/// SOAPAction of each call.
		/// </summary>
		private const string NS = Ns.XMLDA;

		/// <summary>
		/// These values reach a gateway only when it is first created for a key. After that only
		/// the property setters push changes, so a second client with the same base URL works with
		/// the values already in the shared gateway until it sets its own.
		/// </summary>
		private int disconnectIdleTime = 60;
		private int waitAfterConnect = 0;
		private int waitAfterAddItems = 0;
		private bool readFromDevice = false;

		/// <summary>Gateways of the in-process URLs, one per URL (the query part left out).</summary>
		private static Hashtable gateways = new Hashtable();

		/// <summary>
		/// Leaves Url unset; XmlServer assigns it. IsHttp and Gateway read Url on every call, so
		/// assigning another Url later moves the following calls to another route or gateway.
		/// </summary>
		public OpcXmlDA()
		{
		}

		/// <summary>Seconds of idle time after which the in-process gateway releases the OPC DA server.</summary>
		public int OpcDaDisconnectIdleTime
		{
			get { return disconnectIdleTime; }
			// Stores the value and, for a non-http URL, also writes it to the shared gateway,
			// creating and caching that gateway first if its key is not yet in the table. The
			// change then applies to every client mapped to that gateway.
			set { disconnectIdleTime = value; if (!IsHttp) Gateway.DisconnectIdleTime = value; }
		}

		/// <summary>Milliseconds the in-process gateway waits after it connected the OPC DA server.</summary>
		public int OpcDaWaitAfterConnect
		{
			get { return waitAfterConnect; }
			set { waitAfterConnect = value; if (!IsHttp) Gateway.WaitAfterConnect = value; }
		}

		/// <summary>Milliseconds the in-process gateway waits after it added items to an OPC group.</summary>
		public int OpcDaWaitAfterAddItems
		{
			get { return waitAfterAddItems; }
			set { waitAfterAddItems = value; if (!IsHttp) Gateway.WaitAfterAddItems = value; }
		}

		/// <summary>The in-process gateway reads from the device instead of the OPC DA cache.</summary>
		public bool OpcDaReadFromDevice
		{
			get { return readFromDevice; }
			set { readFromDevice = value; if (!IsHttp) Gateway.ReadFromDevice = value; }
		}

		internal bool IsHttp
		{
			get { return Url != null && Url.ToLower().StartsWith("http:"); }
		}

		internal opcxml.daGateway Gateway
		{
			get
			{
				string key = Url == null ? "" : Url;
				int q = key.IndexOf('?');
				if (q >= 0) key = key.Substring(0, q);
				// Lookup and insertion run under one lock on the static table, so concurrent first
				// calls for the same key create only one gateway.
				lock (gateways)
				{
					opcxml.daGateway gw = (opcxml.daGateway)gateways[key];
					if (gw == null)
					{
						// The gateway is built with the full Url, query included. The first URL
						// seen for a key therefore decides how the gateway is constructed, and
						// later URLs that differ only in the query reuse it.
						gw = new opcxml.daGateway(Url);
						gw.DisconnectIdleTime = disconnectIdleTime;
						gw.WaitAfterConnect = waitAfterConnect;
						gw.WaitAfterAddItems = waitAfterAddItems;
						gw.ReadFromDevice = readFromDevice;
						gateways[key] = gw;
					}
					return gw;
				}
			}
		}

		/// <summary>The delegate of an in-process call, or null for a SOAP call.</summary>
		private static Delegate InProcess(IAsyncResult ar)
		{
			// A delegate's BeginInvoke returns a remoting AsyncResult whose AsyncDelegate is that
			// delegate. For any other IAsyncResult the cast yields null, and the calling End
			// method falls back to the SOAP EndInvoke.
			AsyncResult r = ar as AsyncResult;
			return r == null ? null : (Delegate)r.AsyncDelegate;
		}

		// ---------------- GetStatus ----------------

		[SoapDocumentMethod(NS + "GetStatus", RequestNamespace=NS, ResponseNamespace=NS, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[return: XmlElement("GetStatusResult")]
		public ReplyBase GetStatus(string LocaleID, string ClientRequestHandle, out ServerStatus Status)
		{
			// Same two-way pattern as every call below. The gateway receives the arguments
			// unchanged. Invoke serializes them by this method's attributes and returns an array:
			// element 0 is the return value, followed by the out and ref parameters in declaration
			// order, so Status is at index 1.
			if (!IsHttp) return Gateway.GetStatus(LocaleID, ClientRequestHandle, out Status);
			object[] results = Invoke("GetStatus", new object[] { LocaleID, ClientRequestHandle });
			Status = (ServerStatus)results[1];
			return (ReplyBase)results[0];
		}

		public IAsyncResult BeginGetStatus(string LocaleID, string ClientRequestHandle, AsyncCallback callback, object asyncState)
		{
			// A new helper wraps the cached gateway for each call. The callback and state pass
			// through, so the caller gets the same asynchronous contract as with the SOAP
			// BeginInvoke.
			if (!IsHttp) return new AsyncGetStatus(Gateway).beginGetStatus(LocaleID, ClientRequestHandle, callback, asyncState);
			return BeginInvoke("GetStatus", new object[] { LocaleID, ClientRequestHandle }, callback, asyncState);
		}

		public ReplyBase EndGetStatus(IAsyncResult asyncResult, out ServerStatus Status)
		{
			// The route is chosen by the kind of IAsyncResult, not by IsHttp, so a call begun in
			// process is still ended through its delegate even if Url changed in between. The
			// delegate's EndInvoke returns the out values in the order of the synchronous
			// signature.
			aGetStatus d = InProcess(asyncResult) as aGetStatus;
			if (d != null) return d.EndInvoke(out Status, asyncResult);
			object[] results = EndInvoke(asyncResult);
			Status = (ServerStatus)results[1];
			return (ReplyBase)results[0];
		}

		// ---------------- Read ----------------

		[SoapDocumentMethod(NS + "Read", RequestNamespace=NS, ResponseNamespace=NS, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[return: XmlElement("ReadResult")]
		public ReplyBase Read(RequestOptions Options, ReadRequestItemList ItemList, out ReplyItemList RItemList,
			[XmlElement("Errors")] out OPCError[] Errors)
		{
			if (!IsHttp) return Gateway.Read(Options, ItemList, out RItemList, out Errors);
			// RItemList, the first out parameter, takes index 1, which places Errors at index 2.
			object[] results = Invoke("Read", new object[] { Options, ItemList });
			RItemList = (ReplyItemList)results[1];
			Errors = (OPCError[])results[2];
			return (ReplyBase)results[0];
		}

		public IAsyncResult BeginRead(RequestOptions Options, ReadRequestItemList ItemList, AsyncCallback callback, object asyncState)
		{
			if (!IsHttp) return new AsyncRead(Gateway).beginRead(Options, ItemList, callback, asyncState);
			return BeginInvoke("Read", new object[] { Options, ItemList }, callback, asyncState);
		}

		public ReplyBase EndRead(IAsyncResult asyncResult, out ReplyItemList RItemList, out OPCError[] Errors)
		{
			aRead d = InProcess(asyncResult) as aRead;
			if (d != null) return d.EndInvoke(out RItemList, out Errors, asyncResult);
			object[] results = EndInvoke(asyncResult);
			RItemList = (ReplyItemList)results[1];
			Errors = (OPCError[])results[2];
			return (ReplyBase)results[0];
		}

		// ---------------- Write ----------------

		[SoapDocumentMethod(NS + "Write", RequestNamespace=NS, ResponseNamespace=NS, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[return: XmlElement("WriteResult")]
		public ReplyBase Write(RequestOptions Options, WriteRequestItemList ItemList, bool ReturnValuesOnReply,
			out ReplyItemList RItemList, [XmlElement("Errors")] out OPCError[] Errors)
		{
			if (!IsHttp) return Gateway.Write(Options, ItemList, ReturnValuesOnReply, out RItemList, out Errors);
			// Only the position in the object array ties each argument to its message part, so the
			// array order must match the method's parameter order, with ReturnValuesOnReply third.
			object[] results = Invoke("Write", new object[] { Options, ItemList, ReturnValuesOnReply });
			RItemList = (ReplyItemList)results[1];
			Errors = (OPCError[])results[2];
			return (ReplyBase)results[0];
		}

		public IAsyncResult BeginWrite(RequestOptions Options, WriteRequestItemList ItemList, bool ReturnValuesOnReply,
			AsyncCallback callback, object asyncState)
		{
			if (!IsHttp) return new AsyncWrite(Gateway).beginWrite(Options, ItemList, ReturnValuesOnReply, callback, asyncState);
			return BeginInvoke("Write", new object[] { Options, ItemList, ReturnValuesOnReply }, callback, asyncState);
		}

		public ReplyBase EndWrite(IAsyncResult asyncResult, out ReplyItemList RItemList, out OPCError[] Errors)
		{
			aWrite d = InProcess(asyncResult) as aWrite;
			if (d != null) return d.EndInvoke(out RItemList, out Errors, asyncResult);
			object[] results = EndInvoke(asyncResult);
			RItemList = (ReplyItemList)results[1];
			Errors = (OPCError[])results[2];
			return (ReplyBase)results[0];
		}

		// ---------------- Subscribe ----------------

		[SoapDocumentMethod(NS + "Subscribe", RequestNamespace=NS, ResponseNamespace=NS, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[return: XmlElement("SubscribeResult")]
		public ReplyBase Subscribe(RequestOptions Options, SubscribeRequestItemList ItemList, bool ReturnValuesOnReply,
			int SubscriptionPingRate, out SubscribeReplyItemList RItemList, [XmlElement("Errors")] out OPCError[] Errors,
			out string ServerSubHandle)
		{
			if (!IsHttp) return Gateway.Subscribe(Options, ItemList, ReturnValuesOnReply, SubscriptionPingRate,
				out RItemList, out Errors, out ServerSubHandle);
			// SubscriptionPingRate follows ReturnValuesOnReply. The reply's ServerSubHandle at
			// index 3 is the handle that SubscriptionPolledRefresh and SubscriptionCancel later
			// take.
			object[] results = Invoke("Subscribe", new object[] { Options, ItemList, ReturnValuesOnReply, SubscriptionPingRate });
			RItemList = (SubscribeReplyItemList)results[1];
			Errors = (OPCError[])results[2];
			ServerSubHandle = (string)results[3];
			return (ReplyBase)results[0];
		}

		public IAsyncResult BeginSubscribe(RequestOptions Options, SubscribeRequestItemList ItemList, bool ReturnValuesOnReply,
			int SubscriptionPingRate, AsyncCallback callback, object asyncState)
		{
			if (!IsHttp) return new AsyncSubscribe(Gateway).beginSubscribe(Options, ItemList, ReturnValuesOnReply,
				SubscriptionPingRate, callback, asyncState);
			return BeginInvoke("Subscribe", new object[] { Options, ItemList, ReturnValuesOnReply, SubscriptionPingRate },
				callback, asyncState);
		}

		public ReplyBase EndSubscribe(IAsyncResult asyncResult, out SubscribeReplyItemList RItemList, out OPCError[] Errors,
			out string ServerSubHandle)
		{
			aSubscribe d = InProcess(asyncResult) as aSubscribe;
			if (d != null) return d.EndInvoke(out RItemList, out Errors, out ServerSubHandle, asyncResult);
			object[] results = EndInvoke(asyncResult);
			RItemList = (SubscribeReplyItemList)results[1];
			Errors = (OPCError[])results[2];
			ServerSubHandle = (string)results[3];
			return (ReplyBase)results[0];
		}

		// ---------------- SubscriptionPolledRefresh ----------------

		[SoapDocumentMethod(NS + "SubscriptionPolledRefresh", RequestNamespace=NS, ResponseNamespace=NS, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[return: XmlElement("SubscriptionPolledRefreshResult")]
		public ReplyBase SubscriptionPolledRefresh(RequestOptions Options, [XmlElement("ServerSubHandles")] string[] ServerSubHandles,
			DateTime HoldTime, bool HoldTimeSpecified, int WaitTime, bool ReturnAllItems,
			[XmlElement("InvalidServerSubHandles")] out string[] InvalidServerSubHandles,
			[XmlElement("RItemList")] out SubscribePolledRefreshReplyItemList[] RItemList,
			[XmlElement("Errors")] out OPCError[] Errors, out bool DataBufferOverflow)
		{
			// HoldTimeSpecified is passed as its own argument because the serializer writes the
			// optional HoldTime element only when its Specified companion is true.
			if (!IsHttp) return Gateway.SubscriptionPolledRefresh(Options, ServerSubHandles, HoldTime, HoldTimeSpecified,
				WaitTime, ReturnAllItems, out InvalidServerSubHandles, out RItemList, out Errors, out DataBufferOverflow);
			object[] results = Invoke("SubscriptionPolledRefresh", new object[] { Options, ServerSubHandles, HoldTime,
				HoldTimeSpecified, WaitTime, ReturnAllItems });
			// The return value here is followed by four out values, so InvalidServerSubHandles is
			// at index 1 and DataBufferOverflow at index 4.
			InvalidServerSubHandles = (string[])results[1];
			RItemList = (SubscribePolledRefreshReplyItemList[])results[2];
			Errors = (OPCError[])results[3];
			DataBufferOverflow = (bool)results[4];
			return (ReplyBase)results[0];
		}

		public IAsyncResult BeginSubscriptionPolledRefresh(RequestOptions Options, string[] ServerSubHandles,
			DateTime HoldTime, bool HoldTimeSpecified, int WaitTime, bool ReturnAllItems,
			AsyncCallback callback, object asyncState)
		{
			if (!IsHttp) return new AsyncSubscriptionPolledRefresh(Gateway).beginPoll(Options, ServerSubHandles, HoldTime,
				HoldTimeSpecified, WaitTime, ReturnAllItems, callback, asyncState);
			return BeginInvoke("SubscriptionPolledRefresh", new object[] { Options, ServerSubHandles, HoldTime,
				HoldTimeSpecified, WaitTime, ReturnAllItems }, callback, asyncState);
		}

		public ReplyBase EndSubscriptionPolledRefresh(IAsyncResult asyncResult, out string[] InvalidServerSubHandles,
			out SubscribePolledRefreshReplyItemList[] RItemList, out OPCError[] Errors, out bool DataBufferOverflow)
		{
			aSubscriptionPolledRefresh d = InProcess(asyncResult) as aSubscriptionPolledRefresh;
			if (d != null) return d.EndInvoke(out InvalidServerSubHandles, out RItemList, out Errors,
				out DataBufferOverflow, asyncResult);
			object[] results = EndInvoke(asyncResult);
			InvalidServerSubHandles = (string[])results[1];
			RItemList = (SubscribePolledRefreshReplyItemList[])results[2];
			Errors = (OPCError[])results[3];
			DataBufferOverflow = (bool)results[4];
			return (ReplyBase)results[0];
		}

		// ---------------- SubscriptionCancel ----------------

		[SoapDocumentMethod(NS + "SubscriptionCancel", RequestNamespace=NS, ResponseNamespace=NS, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		public void SubscriptionCancel(string ServerSubHandle, ref string ClientRequestHandle)
		{
			if (!IsHttp)
			{
				Gateway.SubscriptionCancel(ServerSubHandle, ref ClientRequestHandle);
				return;
			}
			// The method returns void, so the reply array holds only the ref parameter, and
			// ClientRequestHandle is read from index 0, not 1.
			object[] results = Invoke("SubscriptionCancel", new object[] { ServerSubHandle, ClientRequestHandle });
			ClientRequestHandle = (string)results[0];
		}

		// ---------------- Browse ----------------

		[SoapDocumentMethod(NS + "Browse", RequestNamespace=NS, ResponseNamespace=NS, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[return: XmlElement("BrowseResult")]
		public ReplyBase Browse([XmlElement("PropertyNames")] XmlQualifiedName[] PropertyNames, string LocaleID,
			string ClientRequestHandle, string ItemPath, string ItemName, ref string ContinuationPoint,
			int MaxElementsReturned, browseFilter BrowseFilter, string ElementNameFilter, string VendorFilter,
			bool ReturnAllProperties, bool ReturnPropertyValues, bool ReturnErrorText,
			[XmlElement("Elements")] out BrowseElement[] Elements, [XmlElement("Errors")] out OPCError[] Errors,
			out bool MoreElements)
		{
			// ContinuationPoint is ref: the caller passes back the value from the previous call to
			// resume browsing, and the reply overwrites it. MoreElements tells whether another
			// call is needed.
			if (!IsHttp) return Gateway.Browse(PropertyNames, LocaleID, ClientRequestHandle, ItemPath, ItemName,
				ref ContinuationPoint, MaxElementsReturned, BrowseFilter, ElementNameFilter, VendorFilter,
				ReturnAllProperties, ReturnPropertyValues, ReturnErrorText, out Elements, out Errors, out MoreElements);
			object[] results = Invoke("Browse", new object[] { PropertyNames, LocaleID, ClientRequestHandle, ItemPath,
				ItemName, ContinuationPoint, MaxElementsReturned, BrowseFilter, ElementNameFilter, VendorFilter,
				ReturnAllProperties, ReturnPropertyValues, ReturnErrorText });
			// Because ContinuationPoint is the first ref parameter, it takes index 1, which shifts
			// Elements to 2, Errors to 3 and MoreElements to 4.
			ContinuationPoint = (string)results[1];
			Elements = (BrowseElement[])results[2];
			Errors = (OPCError[])results[3];
			MoreElements = (bool)results[4];
			return (ReplyBase)results[0];
		}

		// ---------------- GetProperties ----------------

		[SoapDocumentMethod(NS + "GetProperties", RequestNamespace=NS, ResponseNamespace=NS, Use=SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
		[return: XmlElement("GetPropertiesResult")]
		public ReplyBase GetProperties([XmlElement("ItemIDs")] ItemIdentifier[] ItemIDs,
			[XmlElement("PropertyNames")] XmlQualifiedName[] PropertyNames, string LocaleID, string ClientRequestHandle,
			string ItemPath, bool ReturnAllProperties, bool ReturnPropertyValues, bool ReturnErrorText,
			[XmlElement("PropertyLists")] out PropertyReplyList[] PropertyLists, [XmlElement("Errors")] out OPCError[] Errors)
		{
			// The ItemIDs and PropertyNames arrays are written as repeated elements under the
			// names in their XmlElement attributes, and PropertyLists holds one reply list per
			// requested item.
			if (!IsHttp) return Gateway.GetProperties(ItemIDs, PropertyNames, LocaleID, ClientRequestHandle, ItemPath,
				ReturnAllProperties, ReturnPropertyValues, ReturnErrorText, out PropertyLists, out Errors);
			object[] results = Invoke("GetProperties", new object[] { ItemIDs, PropertyNames, LocaleID, ClientRequestHandle,
				ItemPath, ReturnAllProperties, ReturnPropertyValues, ReturnErrorText });
			PropertyLists = (PropertyReplyList[])results[1];
			Errors = (OPCError[])results[2];
			return (ReplyBase)results[0];
		}
	}

	/// <summary>
	/// The XML-DA web service proxy under the name of its WSDL service (the data binding uses it).
	/// </summary>
	public class Service : OpcXmlDA
	{
	}
}
