using System;
using System.Collections;
using System.Threading;
using System.Reflection;

namespace xmldanet

{
	/// <summary>
	/// Summary description for binding.
	/// </summary>
	internal class XmlDaDataBind
	{
		private DataBind Parent=null;
		internal xmldanet.xmlda.Service xdaSrv=null;
		private int updRate;
		internal Subscriptions subscriptions=null;
		private DataBindCallbackErrorEventHandler userErrHandler=null;

		// Since this client only has one subscription with the OPC server we store the
		// server handle (assigned by the OPC server in the Subscribe service reply message)
		// to connect its asynchronous replies to the corresponding client subscription
		//
		private string srvSubscrHandle=null;

		// Polling thread (and related objects) for refreshing the client subscription
		//
		private Thread pollThread=null;
		private AutoResetEvent sleepEvent=null;
		private ManualResetEvent stopEvent=null;

		private bool UpdateSubscriptionRequest=false;
		private bool initialValueInBuffer=false;

		// Variables used for flow control at polled refresh sending
		//
		private bool inWaitForLessOutstanding=false;
		private object RefreshAsyncState=null;
		private int RefreshActiveCount=0;

		// Variables retry connect to server
		//
		private int TryCtr=0;

		// Flag to controll sending the polled refresh service with ReturnAllItems = true.
		//
		private bool ReturnAllItems = false;

		// Keep track of ASP page usage of non-owner DataBind instance.
		//
		internal DateTime lastASPDataBindCall=DateTime.MinValue;

		// The PollRefreshHandler delegate type is defined to marshall the poll refresh data from
		// the polling thread to the Windows Forms GUI thread.
		//
		private delegate void PollRefreshHandler(xmldanet.xmlda.ItemValue[] cVal);

		/// <summary>
		/// The web service proxy takes its URL and credentials from the grandparent at construction
		/// time.
		/// </summary>
		internal XmlDaDataBind(DataBind parent,xmldanet.xmlda.Service srv,int rate)
		{
			Parent=parent;

			updRate=rate;
			subscriptions=new Subscriptions();

			// Create a Web Service proxy class to communicate with an OPCXML-DA server
			//
			xdaSrv=new xmldanet.xmlda.Service();
			// Set URL of Web Service proxy
			xdaSrv.Url=Parent.Parent.Url;
			xdaSrv.Credentials=Parent.Parent.Credentials;
		} // XmlDaDataBind

		internal int Start()
		{
			RefreshActiveCount=0;
			inWaitForLessOutstanding=false;

			// Launch a thread that sends SubscriptionPolledRefresh to the server.
			// The period between refresh requests must (at least) be the same as the update rate.
			//
			startPollThread();

			return 0;
		} // Start

		/// <summary>
		/// Blocks for up to 20 seconds while the poll thread cancels the server subscription. The
		/// cache is dropped whether the thread answered or not.
		/// </summary>
		internal void Stop()
		{
			// Request polling thread to end itself
			//
			stopEvent=new ManualResetEvent(false);
			sleepEvent.Set();
			stopEvent.WaitOne(20000,true);
			stopEvent.Close();
			stopEvent=null;

			// Destroy the client subscription
			//
			subscriptions=null;
			Parent.Subscriptions=null;
		} // Stop

		internal void UpdateServerSubscription()
		{
			// Being a simple implementation, changes to the subscription is handled
			// by stopping and the creating the Subscription service all over.
			//
			UpdateSubscriptionRequest=true;
			// Readers will wait again until the new subscription has delivered initial values.
			initialValueInBuffer=false;

			if ( pollThread==null && Parent.Subscriptions.Count>0 )
			{
				Start();
			} // if

			if ( pollThread!=null && Parent.Subscriptions.Count==0 )
			{
				Stop();
			} // if

			// Wake up polling thread to act on UpdateSubscriptionRequest
			//
			sleepEvent.Set();
		} // UpdateServerSubscription

		internal int UpdateRate
		{
			get
			{
				return updRate;
			}

			set
			{
				updRate=value;
			}
		} // UpdateRate

		internal DataBindCallbackErrorEventHandler UserCallbackErrorHandler
		{
			get
			{
				return userErrHandler;
			}

			set
			{
				userErrHandler=value;
			}
		} // UserCallbackErrorHandler

		/// <summary>
		/// Asks the next poll to return all items, not only changes, and wakes the thread at once.
		/// </summary>
		internal int Refresh()
		{
			ReturnAllItems = true;
			sleepEvent.Set();

			return 0;
		} // Refresh

		internal void Dispose()
		{
		} // Dispose

		internal Subscription Subscribe(DataBindSubscription userSubscr)
		{
			Subscription subscr=new Subscription(this);

			subscr.UserSubscription=userSubscr;
			subscriptions.Add(subscr);

			return subscr;
		} // Subscribe

		internal object GetValue(string bindID)
		{
			object ret=null;

			Subscription item=subscriptions.FindID(bindID);
			if ( item==null )
			{
				return null;
			}

			waitForInitialValue();

			if ( item.Value==null )
			{
				return null;
			}

			Type t=item.Value.GetType();
			if ( t.IsArray ) 
			{
				ret=GetItemArrayValue(item);
			}
			else
			{
				ret=GetItemValue(item);
			}

			return ret;
		} // GetValue

		internal object GetValue(string bindID,out xmldanet.xmlda.OPCQuality quality,out DateTime timestamp)
		{
			quality=new xmldanet.xmlda.OPCQuality();
			timestamp=DateTime.MinValue;

			object ret=null;

			Subscription item=subscriptions.FindID(bindID);
			if ( item==null )
			{
				return null;
			}

			waitForInitialValue();

			if ( item.Value==null )
			{
				return null;
			}

			// Reads value fields under the item lock, so they are not changed by
			// DataChangedHandler while being read.
			item.Lock();
			Type t=item.Value.GetType();
			if ( t.IsArray ) 
			{
				ret=GetItemArrayValue(item);
			}
			else
			{
				ret=GetItemValue(item);
			}
			quality=item.Quality;
			timestamp=item.Timestamp;
			item.Unlock();

			return ret;
		} // GetValue
		
		/// <summary>
		/// Windows Forms owners return at once, because blocking would stall the GUI thread that
		/// DataChangedHandler marshals into. Other owners poll every 100 ms. The pre-decrement
		/// gives 99 iterations, about 9.9 seconds at most.
		/// </summary>
		private bool waitForInitialValue()
		{
			// Windows platform does Subscription before showForm so we skipp waiting
			//
			if ( Parent.OwnerForm.GetType().BaseType==typeof(System.Windows.Forms.Form) )
			{
				return initialValueInBuffer;
			}

			// Wait at most 10 sec for Subscription to complete
			if ( initialValueInBuffer==true )
			{
				return true;
			}

			// Returns true only once SubscribeToServer has stored initial values.
			int wait=100;		// Wait 100 times 100 msec
			while (--wait>0)
			{
				if ( initialValueInBuffer==true )
				{
					return true;
				}

				// Wait for Subscription to complete
				Thread.Sleep(100);
			} // while

			return false;
		} // waitForInitialValue

		internal string GetItemValue(string bindID)
		{
			Subscription item=subscriptions.FindID(bindID);
			if ( item==null )
			{
				return null;
			}

			waitForInitialValue();

			if ( item.Value==null )
			{
				return null;
			}

			return GetItemValue(item);
		} // GetItemValue

		private string GetItemValue(Subscription item)
		{
			string tmp=null;

			Type t=item.Value.GetType();
			if ( t.IsArray ) 
			{
				object val=null;
				// Take first element from array
				foreach (object obj in (Array)item.Value )
				{
					val=obj;
					break;
				} // foreach
				
				// Make it a string
				tmp=ValueToString(item,val);
			}
			else
			{
				tmp=ValueToString(item,item.Value);
			}

			return tmp;
		} // GetItemValue

		internal string[] GetItemArrayValue(string bindID)
		{
			Subscription item=subscriptions.FindID(bindID);
			if ( item==null )
			{
				return null;
			}

			waitForInitialValue();

			if ( item.Value==null )
			{
				return null;
			}

			return GetItemArrayValue(item);
		} // GetItemArrayValue

		private string[] GetItemArrayValue(Subscription item)
		{
			object tmp=null;

			Type t=item.Value.GetType();
			if ( t.IsArray ) 
			{
				ArrayList strArr=new ArrayList();
				foreach (object elem in (Array)item.Value)
				{
					tmp=ValueToString(item,elem);
					strArr.Add(tmp);
				} // foreach

				tmp=strArr.ToArray(typeof(string));
			}
			else
			{
				tmp=ValueToString(item,item.Value);

				ArrayList strArr=new ArrayList();
				strArr.Add(tmp);
				tmp=strArr.ToArray(typeof(string));
			}

			return (string[])tmp;
		} // GetItemArrayValue

		private void startPollThread()
		{
			sleepEvent=new AutoResetEvent(false);
			pollThread=new Thread(new ThreadStart(PollThread));
			pollThread.Name="Subscription Poll";
			pollThread.Start();
		} // startPollThread

		/// <summary>
		/// Body of the poll thread. Each pass clears a stale wake-up, throttles when more than one
		/// refresh is outstanding, handles stop and resubscribe requests, then sends at most one
		/// polled refresh and sleeps out the rest of the update rate.
		/// </summary>
		private void PollThread()
		{
			long lastCall=DateTime.Now.Ticks;
			int waitTime;
			
			// Thread loop until stopped in Stop() method.
			// 
			while(true)
			{
				// Clear wake-up timer
				//
				sleepEvent.WaitOne(0,false);

				// Wait for less concurrent outstanding async refresh calls
				// 
				if ( RefreshActiveCount>1 )
				{
					// Throttle wait is twice the update rate, but never less than 10 seconds. For
					// example, updRate 2000 gives 10000 ms and updRate 8000 gives 16000 ms.
					// RefreshReply sets sleepEvent to cut this wait short when a reply frees a
					// slot.
					waitTime=updRate*2;
					if ( waitTime<=10000 ) waitTime=10000;
					inWaitForLessOutstanding=true;
					sleepEvent.WaitOne(waitTime,false);
					inWaitForLessOutstanding=false;

					// We have a server error, set quality of all subscribed signals to
					// BadCommFailure.
					//
					if ( stopEvent==null && UpdateSubscriptionRequest==false && RefreshActiveCount>1 )
					{
						// Reset Quality to BadCommFailure
						//
						xmldanet.xmlda.OPCQuality newQuality=new xmldanet.xmlda.OPCQuality();
						newQuality.QualityField=xmldanet.xmlda.qualityBits.badCommFailure;
						SetQualityOfInputSignals(newQuality);

						// We assume the server has been reset...(forget previous
						// outstanding async refresh requests)
						//
						RefreshActiveCount=0;
					} // if
				} // if

				// Check stop request
				//
				if ( stopEvent!=null )
				{
					// Cancel the client subscription of the server
					//
					string cancelAction="C";
					try
					{
						xdaSrv.SubscriptionCancel(srvSubscrHandle,ref cancelAction);
						srvSubscrHandle=null;
					}
					catch {}

					// Wake up client thread waiting for completion
					//
					if ( stopEvent!=null ) stopEvent.Set();

					pollThread=null;
					return;
				}

				// Check cancel request
				//
				if ( UpdateSubscriptionRequest==true )
				{
					string cancelAction="U";
					try
					{
						if ( srvSubscrHandle!=null )
						{
							xdaSrv.SubscriptionCancel(srvSubscrHandle,ref cancelAction);
							srvSubscrHandle=null;
						}
					}
					catch {}
				} // if

				// Create the Subscription on the OPC/XML-DA server
				//
				if ( srvSubscrHandle==null )
				{
					// SubscribeToServer returns -1 only when the parent has no subscriptions. -2
					// (server errors) does not end the thread, and the next pass runs with
					// whatever handle the server returned.
					try
					{
						if ( SubscribeToServer()==-1 )
						{
							// Connection error or odd Subscribe server reply.
							// Leave polling thread.
							//
							pollThread=null;
							return;
						} // if
					}
					catch
					{
						// Server not reachable, wait and try again
						//
						sleepEvent.WaitOne(5000,false);
						continue;
					}
				} // if

				if ( RefreshActiveCount<=1 )
				{
					if ( subscriptions!=null && subscriptions.Count>0 )
					{
						// To be nice to IIS server (and its worker
						// process reycling), we do not hang around on
						// our own if there are only subscriptions for itmes
						// on the ASPDataBind list.
						//
						// Our reason for existence in this wierd ASP.NET
						// context is to keep updating items on the ASPDataBind
						// ItemList in case other users of that list fires up
						// and use these same monitored items.
						//
						if ( subscriptions.hasOnlyASPsubscriptions() 
							 && lastASPDataBindCall.AddSeconds(Parent.Parent.ServerReleaseDelay)<DateTime.Now
							)
						{
							string cancelAction="C";
							try
							{
								xdaSrv.SubscriptionCancel(srvSubscrHandle,ref cancelAction);
								srvSubscrHandle=null;
							}
							catch {}

							// Leave polling thread.
							//
							pollThread=null;
							return;
						}

						// We update the refreshTime stamp here and not in the Refresh event
						// handler because subscription is more like a heartbeat monitoring the
						// servers uptime than a status of the signals....it is a poor mans
						// alive indicator.
						//
						// Prepare SubscribePolledRefresh request to OPC/XML-DA server
						//
						xmldanet.xmlda.RequestOptions option=new xmldanet.xmlda.RequestOptions();
						option.ReturnItemTime=true;

						string[] serverSubs=new string[1];
						serverSubs[0]=srvSubscrHandle;

						// A fixed hold time in the past means the server is not asked to hold the
						// reply. The wait time passed below is twice the update rate.
						DateTime HoldTime=new DateTime(2000,1,1,0,0,0);

						// The current handle travels as async state so that RefreshReply can throw
						// away replies that belong to an earlier server subscription.
						RefreshAsyncState=srvSubscrHandle;
						AsyncCallback cb=new AsyncCallback(this.RefreshReply);
						
						try
						{
							xdaSrv.BeginSubscriptionPolledRefresh(option,serverSubs,HoldTime,false,updRate*2,ReturnAllItems,cb,RefreshAsyncState);
							// ReturnAllItems is cleared only after the request was sent, so a
							// Refresh() call survives a failed send and is retried.
							ReturnAllItems = false;
							RefreshActiveCount++;
							TryCtr=0;
						}
						catch
						{
							string cancelAction="C";
							// Set Quality of all monitored items to BadCommFailure
							//
							xmldanet.xmlda.OPCQuality newQuality=new xmldanet.xmlda.OPCQuality();
							newQuality.QualityField=xmldanet.xmlda.qualityBits.badCommFailure;
							SetQualityOfInputSignals(newQuality);

							// Try to Cancel the current client subscription, but do not
							// break upon failure.
							//
							try { xdaSrv.SubscriptionCancel(srvSubscrHandle,ref cancelAction); }
							catch {}

							// Wait for server to start (dial-up scenario for example)
							//
							try
							{
								// After a failed send, pause 5 seconds, then resubscribe. The
								// break leaves the while loop, which ends the thread.
								TryCtr++;
								sleepEvent.WaitOne(5000,false);

								// Check stop request
								//
								if ( stopEvent!=null )
								{
									// Wake up client thread waiting for completion
									//
									stopEvent.Set();

									// Leave polling thread
									//
									pollThread=null;
									break;
								} // if

								// Create the Subscription on the OPC/XML-DA server
								//
								if ( SubscribeToServer()==-1 )
								{
									// Connection error or odd Subscribe server reply.
									// Leave polling thread.
									//
									pollThread=null;
									break;
								} // if
							
							} catch {}
						}
					} // if

					// Wait for update rate to end
					//
					int thisTime=(int)((DateTime.Now.Ticks-lastCall)/TimeSpan.TicksPerMillisecond);
					waitTime=updRate-thisTime;
					if ( waitTime<0 ) waitTime=0;
					sleepEvent.WaitOne(waitTime,false);
					lastCall=DateTime.Now.Ticks;
				}
			} // while not end thread request
		} // PollThread

		/// <summary>
		/// Completion callback for BeginSubscriptionPolledRefresh, running on a thread pool thread.
		/// Every path lowers RefreshActiveCount exactly once, so the poll loop's throttle count
		/// stays balanced.
		/// </summary>
		private void RefreshReply(IAsyncResult ar)
		{
			// While a resubscribe is pending, replies to the old subscription are only counted
			// down and never applied.
			if ( UpdateSubscriptionRequest )
			{
				RefreshActiveCount--;
				return;
			}

			// A refresh reply is old if it not matches the current server
			// subscription handle.
			//
			if ( !object.Equals(ar.AsyncState,srvSubscrHandle) )
			{
				RefreshActiveCount--;
				return;
			}

			// Get parameters of invokation
			//
			bool refreshComplete;
			string[] crIDs=null;
			xmldanet.xmlda.SubscribePolledRefreshReplyItemList[] items=null;

			try
			{
				xmldanet.xmlda.OPCError[] errors=null;
				xdaSrv.EndSubscriptionPolledRefresh(ar,out crIDs,out items,out errors,out refreshComplete);
				RefreshActiveCount--;

				// If server has been reset, the CancelRequest needs a new HandleServerSubscription handle
				// to cancel the server subscription.
				//
				if ( crIDs!=null && crIDs.Length>0 )
				{
					srvSubscrHandle=null;
					if ( inWaitForLessOutstanding )
					{
						sleepEvent.Set();
					}
				}
				else
				{
					// There is room for the next request
					//
					if ( inWaitForLessOutstanding )
					{
						sleepEvent.Set();
					}

					// Update subscription cache
					//
					if ( items!=null && items.Length>0 )
					{
						// Only the first reply list is used, because this client sends one server
						// subscription per refresh.
						DataChangedHandler(items[0].Items);
					} // if
				} // else
			} 
			catch(Exception)
			{
				// Decrement first, so a failed EndSubscriptionPolledRefresh still frees its slot
				// in the throttle count.
				RefreshActiveCount--;

				// Try to Cancel the current client subscription, but do not
				// break upon failure.
				//
				// Because the EndRead caused an exception, we can not expect any reliable
				// information as to whether the server is still alive or what its state is.

				// Notify server to cancel subscription
				//

					string newCancelAction="C";
					try
					{
						xdaSrv.SubscriptionCancel(srvSubscrHandle,ref newCancelAction);
						srvSubscrHandle=null;
					}
					catch
					{
					}
					// clear subscription handle so the polling loop will try to create a new one
					//
					srvSubscrHandle=null;
			} // catch
		} // RefreshReply

		public string MsTimeString(DateTime time)
		{
			return time.Hour.ToString()+':'
				+time.Minute.ToString()+':'
				+time.Second.ToString()+'.'
				+time.Millisecond.ToString();
		} // MsTimeString

		private void SetQualityOfInputSignals(xmldanet.xmlda.OPCQuality newQuality)
		{
			subscriptions.Lock();
			foreach ( Subscription subscr in subscriptions )
			{
				subscr.Quality=newQuality;
				subscr.Timestamp=DateTime.Now;
			} // foreach
			subscriptions.Unlock();
		} // SetQualityOfInputSignals

		/// <summary>
		/// Returns 0 on success, -1 when there is nothing to subscribe, and -2 when the server
		/// reported errors. The flag is cleared first, so a resubscribe requested during the call
		/// is not lost.
		/// </summary>
		private int SubscribeToServer()
		{
			UpdateSubscriptionRequest=false;

			if ( Parent.Subscriptions==null )
			{
				return -1;
			} // if

			if ( Parent.Subscriptions.Count==0 )
			{
				return -1;
			} // if

			// Prepare Subscribe request to OPC/XML-DA server
			//
			Parent.Subscriptions.Lock();
			xmldanet.xmlda.RequestOptions option=new xmldanet.xmlda.RequestOptions();
			option.ReturnItemTime=true;
			option.ReturnErrorText=true;

			xmldanet.xmlda.SubscribeRequestItemList subReq=new xmldanet.xmlda.SubscribeRequestItemList();
			subReq.Items=new xmldanet.xmlda.SubscribeRequestItem [Parent.Subscriptions.Count];
			int ix=0;
			foreach ( DataBindSubscription item in Parent.Subscriptions )
			{
				subReq.Items[ix]=new xmldanet.xmlda.SubscribeRequestItem();
				subReq.Items[ix].ItemName=item.ItemID;
				// The client handle is the item's index in Parent.Subscriptions, as a string.
				// DataChangedHandler parses it back with FindHandle, so that order must match the
				// handles in subscriptions.
				subReq.Items[ix].ClientItemHandle=ix.ToString();
				ix++;
			} // foreach
			Parent.Subscriptions.Unlock();

			// Expiration is four times the update rate, with a 10 second floor. updRate 500 gives
			// 10000 and updRate 5000 gives 20000.
			int expirationTime=10000;
			if ( (updRate*4)>expirationTime ) expirationTime=updRate*4;

			xmldanet.xmlda.SubscribeReplyItemList subReply=null;
			subReq.RequestedSamplingRate=updRate;
			subReq.RequestedSamplingRateSpecified=true;
			// Send Subscribe request to OPC/XML-DA server, must wait for reply
			//
			xmldanet.xmlda.OPCError[] errors;
			xdaSrv.Subscribe(option,
				subReq,
				true,			// ReturnValuesOnReply
				expirationTime,	// MS
				out subReply,
				out errors,
				out srvSubscrHandle);

			if ( errors!=null && errors.Length>0 )
			{
				return -2;
			} // if

			// Update input subscription cache with initial values
			//
			xmldanet.xmlda.ItemValue[] itemValList=new xmldanet.xmlda.ItemValue[subReply.Items.Length];
			for ( int i=0;i<subReply.Items.Length;i++ )
			{
				itemValList[i]=subReply.Items[i].ItemValue;
			} // for

			DataChangedHandler(itemValList);
			// Set only after the initial values are applied, so waiting readers see a filled
			// cache.
			initialValueInBuffer=true;

			return 0;
		} // SubscribeToServer

		/// <summary>
		/// Applies item values to the cache and to bound targets. On a background thread it reposts
		/// itself through the owner form and returns, so all control access happens on the GUI
		/// thread.
		/// </summary>
		private void DataChangedHandler(xmldanet.xmlda.ItemValue[] cVal)
		{
			// If in background thread and not correct GUI thread, restart this method
			// within GUI tread.
			//
			if (Parent.OwnerFormBeginInvoke(new PollRefreshHandler(this.DataChangedHandler),cVal))
				return;

			// We are now in GUI thread at this point
			//
			for ( int i=0;i<cVal.Length;i++ )
			{
				// Stop() can clear subscriptions between queued invocations. Stop here instead of
				// dereferencing null.
				if ( subscriptions==null ) break;

				Subscription cSubscr=null;

				try
				{
					// Find subscription object from subscription handle, and refresh its value.
					//
					cSubscr=subscriptions.FindHandle(Convert.ToInt32(cVal[i].ClientItemHandle));
					if ( cSubscr==null )
					{
						continue;
					}
					cSubscr.Lock();
					cSubscr.Value=cVal[i].Value;
					// Cache fields are written under the item lock, because GetValue reads them
					// from other threads.
					cSubscr.Error=cVal[i].ResultID;
					cSubscr.Quality=cVal[i].Quality;
					if ( cVal[i].TimestampSpecified )
					{
						cSubscr.Timestamp=cVal[i].Timestamp;
					}
					else
					{
						cSubscr.Timestamp=DateTime.Now;
					}
					cSubscr.Unlock();

					// Update output bindings
					//
					DataBindSubscription x=cSubscr.UserSubscription;
						//========================================================//
					// Change text value of textbox with user propertyname    Text  //
					// Change value of progressBar with user propertyname     Value //
					// Change value of trackBar    with user propertyname     Value //
					// Invoke a delegate 'DataBindEventHandler'                     //
					// for items that are DataBindSubscriptions                     //
					// Change value of associated type for all others propertynames //
					//========================================================//
					
					// Is this update for a string, using (no propertyname)
					if ( x.Object.GetType()==typeof(string) )
					{
						// No opereation if string is the monitored container
					}

					// Is this update for a TextBox ?
					else if ( x.Object.GetType()==typeof(System.Windows.Forms.TextBox) &&
						      (x.PropertyName==null||x.PropertyName=="Text"))
					{
						System.Windows.Forms.TextBox txtBox=(System.Windows.Forms.TextBox)x.Object;

						// Array
						if ( txtBox.Multiline && cVal[i].Value.GetType().IsArray )
						{
							txtBox.Text=ArrayToMultiLineString(cSubscr,cVal[i].Value);
						}
						else
						{
							txtBox.Text=ValueToString(cSubscr,cVal[i].Value);
						}
					}
					
					// Is this update for a Checkbox ?
					else if ( x.Object.GetType()==typeof(System.Windows.Forms.CheckBox) &&
						      (x.PropertyName==null||x.PropertyName=="Checked"))
					{
						System.Windows.Forms.CheckBox chkBox=(System.Windows.Forms.CheckBox)x.Object;
						chkBox.Checked=Convert.ToBoolean(cVal[i].Value);
						// Convert always to bool
					} 
					
					// Is this update for a Combobox using (no propertyname)
					else if ( x.Object.GetType()==typeof(System.Windows.Forms.ComboBox) &&
						      (x.PropertyName==null||x.PropertyName=="Text"))
					{
						System.Windows.Forms.ComboBox cmb=(System.Windows.Forms.ComboBox)x.Object;
						
						cmb.Text=ValueToString(cSubscr,cVal[i].Value);
						// Convert always to string
					}
					
					// Is this update for a Combobox.Items 
					else if ( x.Object.GetType()==typeof(System.Windows.Forms.ComboBox.ObjectCollection) &&
						      (x.PropertyName==null||x.PropertyName=="Items"))
					{
						System.Windows.Forms.ComboBox.ObjectCollection items=(System.Windows.Forms.ComboBox.ObjectCollection)x.Object;

						// Array
						if ( cVal[i].Value.GetType().IsArray )
						{
							int size= ((Array)cVal[i].Value).Length;

							// Make room for size ojects
							while (items.Count<x.ElementIndex+size) 
							{
								items.Add("");
							} 
							int n=0;
							foreach (object elem in (Array)cVal[i].Value)
							{
								items[x.ElementIndex+n++]=ValueToString(cSubscr,elem);
							} // foreach
						}
						else // Scalar
						{
							// Make room for our new Info at the needed place at least
							while (items.Count<x.ElementIndex+1) items.Add("");
							items[x.ElementIndex]=ValueToString(cSubscr,cVal[i].Value);
						}
					}

					// Is this update for a Combobox.Items 
					else if ( x.Object.GetType()==typeof(System.Windows.Forms.ComboBox) &&
						x.PropertyName=="Items")
					{
						System.Windows.Forms.ComboBox cb=(System.Windows.Forms.ComboBox)x.Object;
						System.Windows.Forms.ComboBox.ObjectCollection items=cb.Items;

						// Array
						if ( cVal[i].Value.GetType().IsArray )
						{
							int size= ((Array)cVal[i].Value).Length;

							// Make room for size ojects
							while (items.Count<x.ElementIndex+size) 
							{
								items.Add("");
							} 
							int n=0;
							foreach (object elem in (Array)cVal[i].Value)
							{
								items[x.ElementIndex+n++]=ValueToString(cSubscr,elem);
							} // foreach
						}
						else // Scalar
						{
							// Make room for our new Info at the needed place at least
							while (items.Count<x.ElementIndex+1) items.Add("");
							items[x.ElementIndex]=ValueToString(cSubscr,cVal[i].Value);
						}
					}
					
					// Is this update for a Listbox using (no propertyname)
					else if ( x.Object.GetType()==typeof(System.Windows.Forms.ListBox) &&
						      (x.PropertyName==null||x.PropertyName=="Items"))
					{
						System.Windows.Forms.ListBox lb=(System.Windows.Forms.ListBox)x.Object;
						// Array
						if ( cVal[i].Value.GetType().IsArray )
						{
							int size= ((Array)cVal[i].Value).Length;

							// Make room for size ojects
							while (lb.Items.Count<x.ElementIndex+size) 
							{
								lb.Items.Add("");
							} 
							int n=0;
							foreach (object elem in (Array)cVal[i].Value)
							{
								lb.Items[x.ElementIndex+n++]=ValueToString(cSubscr,elem);
							} // foreach
						}
						else // Scalar
						{
							// Make room for our new Info at the needed place at least
							while (lb.Items.Count<x.ElementIndex+1) lb.Items.Add("");
							lb.Items[x.ElementIndex]=ValueToString(cSubscr,cVal[i].Value);
						}
					}

					// Is this update for a Listbox.Items 
					else if ( x.Object.GetType()==typeof(System.Windows.Forms.ListBox.ObjectCollection) &&
						      (x.PropertyName==null||x.PropertyName=="Items"))
					{
						System.Windows.Forms.ListBox.ObjectCollection items=(System.Windows.Forms.ListBox.ObjectCollection)x.Object;
						// Array
						if ( cVal[i].Value.GetType().IsArray )
						{
							int size= ((Array)cVal[i].Value).Length;

							// Make room for size ojects
							while (items.Count<x.ElementIndex+size) 
							{
								items.Add("");
							} 
							int n=0;
							foreach (object elem in (Array)cVal[i].Value)
							{
								items[x.ElementIndex+n++]=ValueToString(cSubscr,elem);
							} // foreach
						}
						else // Scalar
						{
							// Make room for our new Info at the needed place at least
							while (items.Count<x.ElementIndex+1) items.Add("");
							items[x.ElementIndex]=ValueToString(cSubscr,cVal[i].Value);
						}
					}

					// Is this update for a Listbox.Items 
					else if ( x.Object.GetType()==typeof(System.Windows.Forms.ListBox) &&
						x.PropertyName=="Items")
					{
						System.Windows.Forms.ListBox lb=(System.Windows.Forms.ListBox)x.Object;
						System.Windows.Forms.ListBox.ObjectCollection items=lb.Items;

						// Array
						if ( cVal[i].Value.GetType().IsArray )
						{
							int size= ((Array)cVal[i].Value).Length;

							// Make room for size ojects
							while (items.Count<x.ElementIndex+size) 
							{
								items.Add("");
							} 
							int n=0;
							foreach (object elem in (Array)cVal[i].Value)
							{
								items[x.ElementIndex+n++]=ValueToString(cSubscr,elem);
							} // foreach
						}
						else // Scalar
						{
							// Make room for our new Info at the needed place at least
							while (items.Count<x.ElementIndex+1) items.Add("");
							items[x.ElementIndex]=ValueToString(cSubscr,cVal[i].Value);
						}
					}

					// Is this update for a ListView using (no propertyname)
					else if ( x.Object.GetType()==typeof(System.Windows.Forms.ListView) &&
						      (x.PropertyName==null||x.PropertyName=="Items"))
					{
						System.Windows.Forms.ListView lv=(System.Windows.Forms.ListView)x.Object;
						// Array
						if ( cVal[i].Value.GetType().IsArray )
						{
							int size= ((Array)cVal[i].Value).Length;

							// Make room for size ojects
							while (lv.Items.Count<x.ElementIndex+size) 
							{
								lv.Items.Add("");
							}
							int n=0; 
							foreach (object elem in (Array)cVal[i].Value)
							{
								lv.Items[x.ElementIndex+n++].Text=ValueToString(cSubscr,elem);
							} // foreach
						}
						else // Scalar
						{
							// Make room for our new Info at the needed place at least
							while (lv.Items.Count<x.ElementIndex+1) lv.Items.Add("");
							lv.Items[x.ElementIndex].Text=ValueToString(cSubscr,cVal[i].Value);
						}
					}

					// Is this update for a ListView.item using (no propertyname)
					else if ( x.Object.GetType()==typeof(System.Windows.Forms.ListView.ListViewItemCollection) &&
						      (x.PropertyName==null||x.PropertyName=="Items"))
					{
						System.Windows.Forms.ListView.ListViewItemCollection items=(System.Windows.Forms.ListView.ListViewItemCollection)x.Object;
						// Array
						if ( cVal[i].Value.GetType().IsArray )
						{
							int size= ((Array)cVal[i].Value).Length;
							// Make room for size ojects
							while (items.Count<x.ElementIndex+size) 
							{
								items.Add("");
							} 
							int n=0;
							foreach (object elem in (Array)cVal[i].Value)
							{
								items[x.ElementIndex+n++].Text=ValueToString(cSubscr,elem);
							} // foreach
						}
						else // Scalar
						{
							// Make room for our new Info at the needed place at least
							while (items.Count<x.ElementIndex+1) items.Add("");
							items[x.ElementIndex].Text=ValueToString(cSubscr,cVal[i].Value);
						}
					}

					else if ( x.Object.GetType()==typeof(System.Windows.Forms.ListViewItem.ListViewSubItemCollection) &&
						      x.PropertyName==null)
					{
						System.Windows.Forms.ListViewItem.ListViewSubItemCollection items=(System.Windows.Forms.ListViewItem.ListViewSubItemCollection)x.Object;
						// Array
						if ( cVal[i].Value.GetType().IsArray )
						{
							int size= ((Array)cVal[i].Value).Length;
							// Make room for size ojects
							while (items.Count<x.ElementIndex+size) 
							{
								items.Add("");
							} 
							int n=0;
							foreach (object elem in (Array)cVal[i].Value)
							{
								items[x.ElementIndex+n++].Text=ValueToString(cSubscr,elem);
							} // foreach
						}
						else // Scalar
						{
							// Make room for our new Info at the needed place at least
							while (items.Count<x.ElementIndex+1) items.Add("");
							items[x.ElementIndex].Text=ValueToString(cSubscr,cVal[i].Value);
						}
					}

					// Is this update for a ProgressBar ?
					else if ( x.Object.GetType()==typeof(System.Windows.Forms.ProgressBar) &&
						(x.PropertyName==null||x.PropertyName=="Value"))
					{
						System.Windows.Forms.ProgressBar pgBar=(System.Windows.Forms.ProgressBar)x.Object;
						if ( cVal[i].Value.GetType().IsArray ) 
						{
							continue;
						}
						// Is there a format
						if ( x.Format!=null )
						{
							object val=cVal[i].Value;
							Transform(cSubscr,ref val);
							// The transformed value is written back into cVal, so a value that was
							// scaled here is passed on in its scaled form.
							cVal[i].Value=val;
						}
						// Convert.ToInt32 can throw, and so can a value outside Minimum/Maximum.
						// That lands in the catch and goes to userErrHandler.
						pgBar.Value=Convert.ToInt32(cVal[i].Value);
					}

					else if ( x.Object.GetType()==typeof(System.Windows.Forms.TrackBar) &&
						(x.PropertyName==null||x.PropertyName=="Value"))
					{
						System.Windows.Forms.TrackBar tBar=(System.Windows.Forms.TrackBar)x.Object;
						if ( cVal[i].Value.GetType().IsArray ) 
						{
							continue;
						}
						// Is there a formatstring
						if ( x.Format!=null )
						{
							object val=cVal[i].Value;
							Transform(cSubscr,ref val);
							cVal[i].Value=val;
						}
						tBar.Value=Convert.ToInt32(cVal[i].Value);
					}
					
						// Is this update for a userdefined delgate ?
					else if ( x.Object.GetType()==typeof(DataBindEventHandler) )
					{
						DataBindEventHandler del=(DataBindEventHandler)x.Object;
						DataBindInfo info=new DataBindInfo();
						info.Item=cSubscr.UserSubscription;
						info.Value=cVal[i].Value;
						info.Timestamp=cVal[i].Timestamp;
						info.Quality=cVal[i].Quality;
						if ( cVal[i].ResultID!=null )
						{
							info.Error=opcxml.OpcErrorCode.GetOPCError(cVal[i].ResultID.Name,null);
						} // if
						del.Invoke(this,info);
					}

					// Update all others by invoking user property by Reflection
					else 
					{
					
						// No propertyname
						if ( x.PropertyName==null )
							x.PropertyName="Text";

						Type UserType=null;
						PropertyInfo  UserProperty=null;

						UserType=x.Object.GetType();
						UserProperty=UserType.GetProperty(x.PropertyName);

						object nval=null;

						Type SourceType=cVal[i].Value.GetType();		// Type in which OPC have delivered e.g. Int array, int or string
						Type DestinationType=UserProperty.PropertyType;	// Type in which UserProperty on Control wants it e.g. I.e. string[] or string
						Type DestinationElementType=UserProperty.PropertyType.GetElementType( );

						// Take care of descriptionInfo types
						//
						if ( DestinationType==typeof(DataBindInfo) )
						{
							DestinationType=SourceType;
							DestinationElementType=SourceType.GetElementType( );
						}
						//============================================================//
						if ( SourceType.IsArray )						// OPC delivers an array
						{
							if ( DestinationType.IsArray )				// Destination property is an array
							{
								// We shall try to convert element type
								ArrayList destinationArray=new ArrayList();
								object o=null;
								foreach (object elem in (Array)cVal[i].Value)
								{
									if ( x.Format!=null )
									{
										if ( DestinationElementType==typeof(string) )
										{	//string format
											o=ValueToString(cSubscr,elem);
	
										}
										else
										{
											o=Convert.ChangeType(elem,DestinationElementType);
											Transform(cSubscr,ref o);
										} 
									}
									else
									{
										o=Convert.ChangeType(elem,DestinationElementType);
									}
									destinationArray.Add(o);
								} // foreach
								nval=destinationArray.ToArray(DestinationElementType);
							}
							else
							{ 
								// We choose to take the first element from array. We could have chosen
								// comma separated array from ToString method call.
								object elem=null;
								foreach (object el in (Array)cVal[i].Value )
								{
									elem=el;break;
								} 
								if ( DestinationType==typeof(string) )
								{	//string format
									nval=ValueToString(cSubscr,elem);
								} 
								else
								{
									nval=Convert.ChangeType(elem,DestinationType);
									if ( x.Format!=null )
									{
										Transform(cSubscr,ref nval);
									} 
								}
								// Make it a string
							}
						}
						else
						{
							if ( DestinationType.IsArray )						// Destination property is an array
							{
								// We choose to take the first element from array. We could have chosen
								// comma separated array from ToString method call.
								object cTmp=null;
								if ( DestinationElementType==typeof(string) )
								{	//string format
									cTmp=ValueToString(cSubscr,cVal[i].Value);
								}
								else
								{
									cTmp=Convert.ChangeType(cVal[i].Value,DestinationElementType);
									if ( x.Format!=null )
									{
										Transform(cSubscr,ref cTmp);
									} 
								}
								ArrayList destinationArray=new ArrayList();
								destinationArray.Add(cTmp);
								nval=destinationArray.ToArray(DestinationElementType);
								// Make it a string
							}
							else if ( UserProperty.PropertyType==typeof(string) )
							{
								nval=ValueToString(cSubscr,cVal[i].Value);
							}
							else
							{

								nval=Convert.ChangeType(cVal[i].Value,DestinationType);
								if ( x.Format!=null )
								{
									Transform(cSubscr,ref nval);
								} 
							}
						}
						//============================================================//
						 
						if ( UserProperty.PropertyType==typeof(DataBindInfo) )
						{
							DataBindInfo dataBindInfo=new DataBindInfo();
							dataBindInfo.Item=cSubscr.UserSubscription;
							dataBindInfo.Value=nval;
							if ( cVal[i].ResultID!=null )
							{
								dataBindInfo.Error=opcxml.OpcErrorCode.GetOPCError(cVal[i].ResultID.Name,null);
							} // if
							dataBindInfo.Quality=cVal[i].Quality;
							dataBindInfo.Timestamp=cVal[i].Timestamp;
							UserProperty.SetValue(x.Object,dataBindInfo,null);
						}
						else
						{
							UserProperty.SetValue(x.Object,nval,null);
						}
						//=============================================================//
					
					}
				} // try
				catch (Exception ex) 
				{
					if ( subscriptions==null ) break;

					if ( userErrHandler!=null )
					{
						DataBindInfo info=new DataBindInfo();
						info.Item=cSubscr.UserSubscription;
						info.Value=cVal[i].Value;
						if ( cVal[i].ResultID!=null )
						{
							info.Error=opcxml.OpcErrorCode.GetOPCError(cVal[i].ResultID.Name,null);
						} // if
						info.Quality=cVal[i].Quality;
						info.Timestamp=cVal[i].Timestamp;

						userErrHandler(this,info,ex);
					} // if
				}
			} // for
		} // DataChangedHandler
		

		/// <summary>
		/// Scales numeric values in place as (value + add) * multiply, keeping the boxed type. For
		/// an int 5 with add 1 and multiply 10, the result is 60. Types not listed are left
		/// unchanged.
		/// </summary>
		private void Transform(Subscription item,ref object val)
		{
			DataBindSubscription subscr=item.UserSubscription;
			if ( val.GetType()==typeof(int))
			{
				int ret=(int)val;
				val=(ret+(int)subscr.Format.add) * 
					(int)subscr.Format.multiply;
			} 
			else if ( val.GetType()==typeof(uint))
			{
				uint ret=(uint)val;
				val=(ret+(uint)subscr.Format.add) * 
					(uint)subscr.Format.multiply;
			}  
			else if ( val.GetType()==typeof(double))
			{
				double ret=(double)val;
				val=(ret+subscr.Format.add) * 
					subscr.Format.multiply;
			} 
			else if ( val.GetType()==typeof(float))
			{
				float ret=(float)val;
				val=(ret+(float)subscr.Format.add) * 
					(float)subscr.Format.multiply;
			} 
			else if ( val.GetType()==typeof(long))
			{
				long ret=(long)val;
				val=(ret+(long)subscr.Format.add) * 
					(long)subscr.Format.multiply;
			}
			else if ( val.GetType()==typeof(ulong))
			{
				ulong ret=(ulong)val;
				val=(ret+(ulong)subscr.Format.add) * 
					(ulong)subscr.Format.multiply;
			}
			else if ( val.GetType()==typeof(short))
			{
				short ret=(short)val;
				// Small types are computed in int and cast back, so results wrap without a check.
				// A byte 200 with add 0 and multiply 2 becomes 144.
				val=(System.Int16)((ret+(short)subscr.Format.add) * 
					(short)subscr.Format.multiply);
			} 
			else if ( val.GetType()==typeof(ushort))
			{
				ushort ret=(ushort)val;
				val=(System.UInt16)((ret+(ushort)subscr.Format.add) * 
					(ushort)subscr.Format.multiply);
			}
			else if ( val.GetType()==typeof(byte))
			{
				byte ret=(byte)val;
				val=(System.Byte)((ret+(byte)subscr.Format.add) * 
					(byte)subscr.Format.multiply);
			} 
			else if ( val.GetType()==typeof(sbyte))
			{
				sbyte ret=(sbyte)val;
				val=(System.SByte)((ret+(sbyte)subscr.Format.add) * 
					(sbyte)subscr.Format.multiply);
			}
			else if ( val.GetType()==typeof(decimal))
			{
				decimal ret=(decimal)val;
				val=(ret+(decimal)subscr.Format.add) * 
					(decimal)subscr.Format.multiply;
			} 
		} // Transform

		/// <summary>
		/// Formats a value for display. A cached item error wins over the value. Without a format
		/// string, plain ToString is used and no scaling or quality marking is applied.
		/// </summary>
		private string ValueToString(Subscription item,object val)
		{
			DataBindSubscription subscr=item.UserSubscription;

			if ( item.Error!=null )
			{
				return "***Error "+item.Error.Name;
			} //if

			string ret;
			if ( subscr.Format==null || subscr.Format.format=="")
			{
				ret=val.ToString();
			}
			else
			{
				if ( val.GetType()==typeof(int))
				{
					int cRet=(int)val;
					ret=((cRet+(int)subscr.Format.add) * 
						(int)subscr.Format.multiply).ToString(subscr.Format.format);
				}
				else if ( val.GetType()==typeof(uint))
				{
					uint cRet=(uint)val;
					ret=((cRet+(uint)subscr.Format.add) * 
						(uint)subscr.Format.multiply).ToString(subscr.Format.format);
				} 
				else if ( val.GetType()==typeof(double))
				{
					double cRet=(double)val;
					ret=((cRet+subscr.Format.add) * 
						subscr.Format.multiply).ToString(subscr.Format.format);
				} 
				else if ( val.GetType()==typeof(float))
				{
					float cRet=(float)val;
					ret=((cRet+(float)subscr.Format.add) * 
						(float)subscr.Format.multiply).ToString(subscr.Format.format);
				} 
				else if ( val.GetType()==typeof(long))
				{
					long cRet=(long)val;
					ret=((cRet+(long)subscr.Format.add) * 
						(long)subscr.Format.multiply).ToString(subscr.Format.format);
				}
				else if ( val.GetType()==typeof(ulong))
				{
					ulong cRet=(ulong)val;
					ret=((cRet+(ulong)subscr.Format.add) * 
						(ulong)subscr.Format.multiply).ToString(subscr.Format.format);
				}
				else if ( val.GetType()==typeof(short))
				{
					short cRet=(short)val;
					ret=((System.Int16)((cRet+(short)subscr.Format.add) * 
						(short)subscr.Format.multiply)).ToString(subscr.Format.format);
				} 
				else if ( val.GetType()==typeof(ushort))
				{
					ushort cRet=(ushort)val;
					ret=((System.UInt16)((cRet+(ushort)subscr.Format.add) * 
						(ushort)subscr.Format.multiply)).ToString(subscr.Format.format);
				}
				else if ( val.GetType()==typeof(byte))
				{
					byte cRet=(byte)val;
					ret=((System.Byte)((cRet+(byte)subscr.Format.add) * 
						(byte)subscr.Format.multiply)).ToString(subscr.Format.format);
				} 
				else if ( val.GetType()==typeof(sbyte))
				{
					sbyte cRet=(sbyte)val;
					ret=((System.SByte)((cRet+(sbyte)subscr.Format.add) * 
						(sbyte)subscr.Format.multiply)).ToString(subscr.Format.format);
				}
				else if ( val.GetType()==typeof(decimal))
				{
					decimal cRet=(decimal)val;
					ret=((cRet+(decimal)subscr.Format.add) * 
						(decimal)subscr.Format.multiply).ToString(subscr.Format.format);
				}
				else if ( val.GetType()==typeof(DateTime))
				{
					DateTime cRet=(DateTime)val;
					ret=(cRet).ToString(subscr.Format.format);
				}
				else 
				{
					ret=val.ToString();
				}

				if ( item.Quality!=null )
				{
					// Quality names are compared as text. Any name starting with "bad" can blank
					// the value, and any name other than "good" can append the quality in
					// brackets.
					if ( item.Quality.QualityField.ToString().ToLower().StartsWith("bad") &&
						 subscr.Format.showNoValueOnBadQuality )
					{
						ret="";
					} 
					if ( !item.Quality.QualityField.ToString().ToLower().Equals("good") &&
						subscr.Format.showNonGoodQuality )
					{
						ret+="("+item.Quality+")";
					}
				}
			}
			return ret;
		} // ValueToString

		/// <summary>
		/// Joins the elements with CRLF for a multiline TextBox. Each element is formatted on its
		/// own.
		/// </summary>
		private string ArrayToMultiLineString(Subscription item,object val)
		{
			string ret="";
			foreach ( object o in (Array)val)
			{
				if ( ret!="")
				{
					ret+="\r\n";
				} 
				ret+=ValueToString(item,o);
			} // foreach

			return ret;
		} // ArrayToMultiLineString

		private string[] ArrayToStringArray(Subscription item,object val)
		{
			string[] ret=new string[((Array)val).Length];
			int i=0;
			foreach ( object o in (Array)val)
			{
				ret[i++]=ValueToString(item,o);
			}
			return ret;
		} // ArrayToStringArray
	} // XmlDaDataBind
}
