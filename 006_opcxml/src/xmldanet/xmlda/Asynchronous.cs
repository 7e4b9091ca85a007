/*
 * Wraps the gateway's GetStatus, Read, Write, Subscribe, SubscriptionCancel and
 * SubscriptionPolledRefresh calls for delegate-based asynchronous use. Each class keeps the
 * gateway passed to its constructor, and its begin method starts a private method through a
 * delegate's BeginInvoke. That private method forwards its arguments unchanged to the gateway and,
 * where the gateway call has one, returns its ReplyBase. Results, including out and ref values,
 * reach the caller only through the delegate's EndInvoke. Five classes pass the delegate itself as
 * the async state, so the completion callback can take it from IAsyncResult.AsyncState to call
 * EndInvoke.
 */
using System;

namespace xmldanet.xmlda
{
  /// <summary>
  /// GetStatus
  /// </summary>
  internal class AsyncGetStatus
  {
    #region Private Members
    /// <summary>
    /// This is the gateway every call goes through, set once in the constructor.
    /// </summary>
    private opcxml.daGateway OpcDA;
    private ServerStatus Status;
    /// <summary>
    /// rep is assigned on the thread that runs the delegate, not on the caller's thread.
    /// </summary>
    private ReplyBase rep;
    #endregion

    #region Constructor
    internal AsyncGetStatus(opcxml.daGateway srv)
    {
      OpcDA = srv;
    }
    #endregion
    
    #region Internal Methods
    internal IAsyncResult beginGetStatus(
      string LocaleID, 
      string ClientRequestHandle, 
      System.AsyncCallback callback, 
      object asyncState
      )
    {
      aGetStatus a = new aGetStatus(gstatus);
      // The caller's asyncState is not forwarded; AsyncState holds the aGetStatus delegate
      // instead.
      return a.BeginInvoke(
	LocaleID,
	ClientRequestHandle,
	out  Status,
	callback, 
	a 
	);
    }

    private ReplyBase gstatus (
      string LocaleID, 
      string ClientRequestHandle, 
      out ServerStatus Status
      )
    {
      // The out parameter Status shadows the field of the same name, so the gateway's status is
      // returned through EndInvoke.
      rep = OpcDA.GetStatus(
	LocaleID, 
	ClientRequestHandle, 
	out  Status
	);

      return rep;
    }

    #endregion
  }

  /// <summary>
  /// Read
  /// </summary>
  internal class AsyncRead
  {
    #region Private Members
    private opcxml.daGateway OpcDA;
    private ReplyItemList RItemList;
    private ReplyBase rep;
    private OPCError[] Errors;
    #endregion

    #region Constructor
    internal AsyncRead(opcxml.daGateway srv)
    {
      OpcDA = srv;
    }
    #endregion
    
    #region Internal Methods
    internal IAsyncResult beginRead(
      RequestOptions Options, 
      ReadRequestItemList ItemList, 
      System.AsyncCallback callback, 
      object asyncState
      )
    {
      // The delegate, not the caller's asyncState, becomes AsyncState so the callback can end the
      // call.
      aRead a = new aRead(read);
      return a.BeginInvoke(
			      Options,
			      ItemList,
			      out  RItemList, 
			      out  Errors, 
			      callback, 
			      a 
			      );
    }

    private ReplyBase read (
			    RequestOptions Options, 
			    ReadRequestItemList ItemList, 
			    out ReplyItemList RItemList, 
			    out OPCError[]  Errors
			    )
    {
      // RItemList and Errors here are parameters that shadow the fields; their values come back
      // through EndInvoke.
      rep = OpcDA.Read(
		       Options, 
		       ItemList, 
		       out  RItemList, 
		       out  Errors
		       );

      return rep;
    }

    #endregion
  }

  /// <summary>
  /// Write
  /// </summary>
  internal class AsyncWrite
  {
    #region Private Members
    private opcxml.daGateway OpcDA;
    private ReplyItemList RItemList;
    private ReplyBase rep;
    private OPCError[] Errors;
    #endregion

    #region Constructor
    internal AsyncWrite(opcxml.daGateway srv)
    {
      OpcDA = srv;
    }
    #endregion
    
    #region Internal Methods
    internal IAsyncResult beginWrite(
      RequestOptions Options, 
      WriteRequestItemList ItemList, 
      bool ReturnValuesOnReply,
      System.AsyncCallback callback, 
      object asyncState
      )
    {
      aWrite a = new aWrite(write);
      // ReturnValuesOnReply is captured with the other inputs at BeginInvoke and is used when the
      // delegate runs.
      return a.BeginInvoke(
	Options,
	ItemList, 
	ReturnValuesOnReply,
	out  RItemList, 
	out  Errors, 
	callback, 
	a 
	);
    }

    private ReplyBase write (
      RequestOptions Options, 
      WriteRequestItemList ItemList,  
      bool ReturnValuesOnReply,
      out ReplyItemList RItemList, 
      out OPCError[]  Errors
      )
    {
      // This runs on the delegate's worker thread, and the reply and both out lists come back
      // through EndInvoke.
      rep = OpcDA.Write(
	Options, 
	ItemList,  
	ReturnValuesOnReply,
	out  RItemList, 
	out  Errors
	);

      return rep;
    }

    #endregion
  }

  /// <summary>
  /// Subscribe
  /// </summary>
  internal class AsyncSubscribe
  {
    #region Private Members
    private opcxml.daGateway OpcDA;
    private SubscribeReplyItemList RItemList;
    private ReplyBase rep;
    private OPCError[] Errors;
    private string ServerSubHandle;
    #endregion

    #region Constructor
    internal AsyncSubscribe(opcxml.daGateway srv)
    {
      OpcDA = srv;
    }
    #endregion
    
    #region Internal Methods
    internal IAsyncResult beginSubscribe(
      RequestOptions Options, 
      SubscribeRequestItemList ItemList, 
      bool ReturnValuesOnReply, 
      int SubscriptionPingRate, 
      System.AsyncCallback callback, 
      object asyncState
      )
    {
     
      aSubscribe a = new aSubscribe(subscribe);

      // SubscriptionPingRate is forwarded as given, and ServerSubHandle is one of three out
      // values, so the subscription's handle is known only after EndInvoke.
      return a.BeginInvoke(
        Options,
	ItemList, 
	ReturnValuesOnReply,
	SubscriptionPingRate,
	out  RItemList, 
	out  Errors, 
	out  ServerSubHandle,
	callback, 
	a 
	);
    }

    private ReplyBase subscribe (
      RequestOptions Options, 
      SubscribeRequestItemList ItemList, 
      bool ReturnValuesOnReply,
      int SubscriptionPingRate,
      out SubscribeReplyItemList RItemList, 
      out OPCError[]  Errors, 
      out string  ServerSubHandle
      )
    {
      // The handle returned here identifies the subscription in later cancel and polled refresh
      // calls.
      rep = OpcDA.Subscribe(
			    Options, 
			    ItemList, 
			    ReturnValuesOnReply, 
			    SubscriptionPingRate, 
			    out  RItemList, 
			    out  Errors, 
			    out  ServerSubHandle
			    );
 
      return rep;
    }

    #endregion


  }

  /// <summary>
  /// SubscriptionCancel
  /// </summary>
  internal class AsyncSubscriptionCancel
  {
    #region Private Members
    private opcxml.daGateway OpcDA;
    #endregion
    
    #region Constructor
    internal AsyncSubscriptionCancel(opcxml.daGateway srv)
    {
      OpcDA = srv;
    }
    #endregion
    
    #region Internal Methods
    internal IAsyncResult beginSubscriptionCancel(
      string ServerSubHandle,
      ref string ClientRequestHandle, 
      System.AsyncCallback callback, 
      object asyncState
      )
    {
      aSubscriptionCancel a = new aSubscriptionCancel(subCancel);

      // The updated ClientRequestHandle comes back through EndInvoke's ref parameter and not
      // through the caller's variable.
      return a.BeginInvoke(
			   ServerSubHandle,
			   ref ClientRequestHandle,
			   callback, 
			   a 
			   );
    }

    private void subCancel (
      string ServerSubHandle,
      ref string ClientRequestHandle
      )
    {
      // Nothing is returned, so ending the call yields only the ref handle and any exception.
      OpcDA.SubscriptionCancel(
			       ServerSubHandle,
			       ref  ClientRequestHandle
			       );
    }

    #endregion
  }

  /// <summary>
  /// SubscriptionPolledRefresh
  /// </summary>
  internal class AsyncSubscriptionPolledRefresh
  {
    #region Private Members
    private opcxml.daGateway OpcDA;
    private OPCError[] Errors;
    private bool DataBufferOverflow;
    private SubscribePolledRefreshReplyItemList[] RItemList;
    private string[] InvalidServerSubHandles;
    private ReplyBase rep;
    #endregion

    #region Constructor
    internal AsyncSubscriptionPolledRefresh(opcxml.daGateway srv)
    {
      OpcDA = srv;
    }
    #endregion
    
    #region Internal Methods
    /// <summary>
    /// asyncState is the caller's (XmlDaDataBind.RefreshReply checks it); the polled items, invalid
    /// handles, errors and overflow flag come back only through EndInvoke.
    /// </summary>
    internal IAsyncResult beginPoll(
      RequestOptions Options, 
      string[] ServerSubHandles, 
      DateTime HoldTime, 
      bool HoldTimeSpecified,
      int WaitTime, 
      bool ReturnAllItems,
      System.AsyncCallback callback, 
      object asyncState
      )
    {
      aSubscriptionPolledRefresh a = 
	new aSubscriptionPolledRefresh(subscriptionPolledRefresh);
      // Unlike the other begin methods, this one passes the caller's asyncState, so AsyncState
      // does not hold the delegate.
      return a.BeginInvoke(
			   Options,
			   ServerSubHandles,
			   HoldTime,
			   HoldTimeSpecified,
			   WaitTime,
			   ReturnAllItems,
			   out InvalidServerSubHandles,
			   out  RItemList, 
			   out  Errors, 
			   out  DataBufferOverflow,
			   callback, 
			   asyncState 
			   );
    }

    private ReplyBase subscriptionPolledRefresh (
      RequestOptions Options, 
      string[] ServerSubHandles, 
      DateTime HoldTime,
      bool HoldTimeSpecified,
      int WaitTime, 
      bool ReturnAllItems,
      out string[] InvalidServerSubHandles, 
      out SubscribePolledRefreshReplyItemList[] RItemList, 
      out OPCError[]  Errors,
      out bool  DataBufferOverflow
      )
    {

      // HoldTime, HoldTimeSpecified, WaitTime and ReturnAllItems are passed to the gateway
      // unchanged.
      rep = OpcDA.SubscriptionPolledRefresh(
					    Options, 
					    ServerSubHandles, 
					    HoldTime,
					    HoldTimeSpecified,
					    WaitTime, 
					    ReturnAllItems,
					    out  InvalidServerSubHandles, 
					    out  RItemList, 
					    out  Errors,
					    out  DataBufferOverflow
					    );
    
      return rep;
    }

    #endregion
  }
}
