/*
 * Holds the form's handlers for subscriptions, polled refreshes, property queries and the browse
 * tree, each calling the service object returned by CreateServerInstance. Subscribing builds a
 * request from lvSubscriptionAdd and the option controls. It stores the result as a
 * SubscriptionDef in SubscrDefs and adds the new handle to cbSelHandle and clSubsHandles; cancel
 * and refresh both work from those handles. A refresh is started asynchronously, and its reply is
 * moved back onto the UI thread. RefreshAsyncState marks a refresh in flight and is shared with
 * the auto-refresh worker thread. The browse handlers fill a tree and an item list, then copy
 * chosen items into the read/write, write, subscription and property list views.
 */
using System;
using System.Drawing;
using System.Collections;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.Web.Services.Protocols;
using System.Xml;
using System.Xml.Schema;
using xmldanet;
using xmldanet.xmlda;
using System.Threading;

namespace OpcDXClient
{
	public partial class Form1 : System.Windows.Forms.Form
	{
		//*************************************************************
		// Subscription
		private void ButtonSubscriptionAdd_Click(object sender, System.EventArgs e)
		{
			int i;
			// The request array is sized to the list view, so each row becomes exactly one request
			// item.
			int n = lvSubscriptionAdd.Items.Count;

			SubscriptionDef sd;
			sd = new SubscriptionDef();
			sd.sList = new xmldanet.xmlda.SubscribeRequestItemList();
			sd.sList.Items = new xmldanet.xmlda.SubscribeRequestItem[n];
			// The ping rate box is read in seconds and turned into milliseconds by appending three
			// zeros, e.g. "5" becomes "5000". cbSelHandle_SelChanged later divides by 1000 to
			// restore the box.
			sd.PingRate = tbPingrate.Text + "000";
			sd.SamplingRate = tbSamplingRate.Text;
			sd.DeadBand = tbDeadband.Text;
			sd.Buffering = cbBuffering.Checked;
			sd.ValuesOnReturn = cbValuesOnReturn.Checked;

			i = 0;
			foreach (ListViewItem item in lvSubscriptionAdd.Items)
			{
				sd.sList.Items[i] = new xmldanet.xmlda.SubscribeRequestItem();
				// The row index serves as the client item handle, so handles run 0, 1, 2 in list
				// order.
				sd.sList.Items[i].ClientItemHandle = i.ToString();
				// With an empty deadband box the item is sent with DeadbandSpecified false, so no
				// deadband value is transmitted for it.
				if (tbDeadband.Text == "")
				{
					sd.sList.Items[i].DeadbandSpecified = false;
				}
				else
				{
					sd.sList.Items[i].DeadbandSpecified = true;
					sd.sList.Items[i].Deadband = System.Convert.ToSingle(tbDeadband.Text);
				}
				sd.sList.Items[i].EnableBuffering = cbBuffering.Checked;
				sd.sList.Items[i].EnableBufferingSpecified = true;
				sd.sList.Items[i].ItemPath = item.Text;
				sd.sList.Items[i].ItemName = item.SubItems[1].Text;
				// Every item gets the same sampling rate from the one text box; a non-numeric
				// entry throws here, before the try block, so the handler's catch does not see it.
				sd.sList.Items[i].RequestedSamplingRate = System.Convert.ToInt32(tbSamplingRate.Text);
				sd.sList.Items[i].RequestedSamplingRateSpecified = true;
				// Columns past path and name hold results from an earlier subscribe. They are
				// stripped so this call's ResultID column lands in the third position again.
				while (lvSubscriptionAdd.Items[i].SubItems.Count > 2)
				{
					lvSubscriptionAdd.Items[i].SubItems.RemoveAt(2);
				}
				i++;
			}
			xmldanet.xmlda.RequestOptions options = new xmldanet.xmlda.RequestOptions();
			options.ReturnItemTime = true;
			options.ReturnItemName = true;
			options.LocaleID = Options.config.LocaleID;
			options.ClientRequestHandle = Options.config.ClientHandle;

			// Captured once, so the checkbox state used for the request also decides whether
			// lvRefresh is filled below.
			bool returnvalues = cbValuesOnReturn.Checked;
			try
			{
				string subscriptionHandle;

				statusBarAccess.Text = "Waiting for Service Reply";
				tbSubscriptionRslt.Text = "";
				this.Update();
				// A fresh service instance is created per call and kept in srv; it is also stored
				// with the definition.
				srv = CreateServerInstance();
				System.DateTime dstart = System.DateTime.Now;
				xmldanet.xmlda.SubscribeReplyItemList retval;
				xmldanet.xmlda.OPCError[] errorlist;
				// The ping rate string built above is converted back to an int for the call; the
				// reply fills the item results, an error list and the new subscription handle.
				xmldanet.xmlda.ReplyBase reply = srv.Subscribe(options, sd.sList, returnvalues, System.Convert.ToInt32(sd.PingRate), out retval, out errorlist, out subscriptionHandle);
				System.DateTime dend = System.DateTime.Now;
				statusBarAccess.Text = "";

				string outtxt = "";
				outtxt += "Server State: \t\t"		  + reply.ServerState.ToString() + "\r\n";
				outtxt += "Client request at: \t\t" + MsTimeString(dstart) + "\r\n";
				outtxt += "Server received at: \t\t" + MsTimeString(reply.RcvTime) + "\r\n";
				outtxt += "Server replied at: \t\t"  + MsTimeString(reply.ReplyTime) + "\r\n";
				outtxt +=  "Client received reply at: \t" + MsTimeString(dend);
				// Only non-null errors are appended, each on its own line after the timing block.
				if (errorlist != null)
				{
					foreach (xmldanet.xmlda.OPCError err in errorlist)
					{
						if (err != null)
							outtxt += "\r\n" + err.ID.Name + "     " + err.Text;
					}
				}
				tbSubscriptionRslt.Text = outtxt;
				// Without a handle nothing is stored, so the handle lists and SubscrDefs stay as
				// they were.
				if (subscriptionHandle == null){
					statusBarAccess.Text = "";
					return;
				}
				// If a definition with the same handle already exists, it and its list entries are
				// removed first, so the handle appears only once in each list.
				SubscriptionDef tmpsd = SubscrDefs.Find(subscriptionHandle);
				if (tmpsd != null)
				{
					SubscrDefs.Remove(tmpsd);
					clSubsHandles.Items.Remove(subscriptionHandle);		//remove handle from refresh checked listbox
					cbSelHandle.Items.Remove(subscriptionHandle);
					// After the removal, the first remaining handle is selected, or none when the
					// list is empty.
					cbSelHandle.SelectedIndex = cbSelHandle.Items.Count > 0 ? 0 : -1;
				}
				sd.SubscriptionHandle = subscriptionHandle;
				sd.Srv = srv;
				sd.ClientReqHandle = options.ClientRequestHandle;
				SubscrDefs.Add(sd);
				// New handles go to the top of both lists. The refresh list entry is checked so
				// the next refresh includes this subscription.
				cbSelHandle.Items.Insert(0, subscriptionHandle);
				cbSelHandle.SelectedIndex = 0;
				clSubsHandles.Items.Insert(0, subscriptionHandle);
				clSubsHandles.SetItemChecked(0, true);
				if (returnvalues)
				{
					// The refresh view is cleared only when values were requested; otherwise
					// earlier refresh rows stay.
					lvRefresh.Items.Clear();
				}
				// i tracks the request row that each reply item belongs to, and it advances for
				// every reply entry, including null ones.
				i = 0;
				if (retval.Items != null)
				{
					foreach (xmldanet.xmlda.SubscribeItemValue itemval in retval.Items)
					{
						int j;
						if (itemval != null)
						{
							j = i;
							// When the reply has fewer or more entries than the request, positions
							// no longer line up. The code scans forward from i by item name.
							// Example: requests A, B, C and replies A, C; the second reply starts
							// at j=1, skips B and sets i=2.
							if (retval.Items.Length != sd.sList.Items.Length)
							{
								try
								{
									// If no matching name is found before the end of the request
									// array, the exception is swallowed and i keeps its earlier
									// value.
									for (; itemval.ItemValue.ItemName != sd.sList.Items[j].ItemName; j++){}
									i = j;
								}
								catch
								{
								}
							}
							if (itemval.ItemValue.ResultID != null)
								lvSubscriptionAdd.Items[i].SubItems.Add(itemval.ItemValue.ResultID.Name);
							if (returnvalues)
							{
								// One refresh row per returned item: the subitems go to the row
								// just added, as i follows the requests, not the refresh rows.
								ListViewItem lvi = lvRefresh.Items.Add(itemval.ItemValue.ItemPath);
								lvi.SubItems.Add(itemval.ItemValue.ItemName);
							

								// With a value, the row gets the value and an empty fourth column.
								// Without one, the value column is empty and the ResultID name, if
								// any, fills the fourth column.
								if (itemval.ItemValue.Value != null)
								{
									lvi.SubItems.Add(itemval.ItemValue.Value.ToString());
									// Quality ...
									lvi.SubItems.Add("");
								}
								else
								{
									lvi.SubItems.Add("");
									if (itemval.ItemValue.ResultID != null)
										lvi.SubItems.Add(itemval.ItemValue.ResultID.Name);
								}
							}
						}
						i++;
					}
				}
			}
			catch (System.Exception ex)
			{
				// The inner exception message is appended because service faults often carry the
				// useful detail there.
				string strout = ex.Message;
				if (ex.InnerException != null)
				{
					strout += "\r\nInner Exception:\r\n" + ex.InnerException.Message;
				}
				tbSubscriptionRslt.Text = strout;
				statusBarAccess.Text = "";
			}
		}
		// Fill text boxes when a different subscription handle is selected
		private void cbSelHandle_SelChanged(object sender, System.EventArgs e)
		{
			int i;
			// Scans every stored definition and reloads the subscription list and option controls
			// from the one whose handle matches the combo text.
			IEnumerator e1 = SubscrDefs.GetEnumerator();
			while (e1.MoveNext())
			{
				SubscriptionDef sd;
				sd = (SubscriptionDef) e1.Current;
				if (sd.SubscriptionHandle == cbSelHandle.Text)
				{
					lvSubscriptionAdd.Items.Clear();
					foreach (xmldanet.xmlda.SubscribeRequestItem ix in sd.sList.Items)
					{
						ListViewItem lvi;
						lvi = lvSubscriptionAdd.Items.Add(ix.ItemPath);
						lvi.SubItems.Add(ix.ItemName);
					}
					// Reverses the millisecond conversion from subscribe, e.g. "5000" gives 5 in
					// the ping rate box.
					i = System.Convert.ToInt32(sd.PingRate) / 1000;
					tbPingrate.Text = i.ToString();
					tbSamplingRate.Text = sd.SamplingRate;
					tbDeadband.Text = sd.DeadBand;
					cbBuffering.Checked = sd.Buffering;
					cbValuesOnReturn.Checked = sd.ValuesOnReturn;
				}
			}
		}
		// Cancel a subscription
		private void ButtonSubscriptionCancel_Click(object sender, System.EventArgs e)
		{
			int i;
			// sd keeps the definition being processed so the catch block can remove it from local
			// state.
			IEnumerator e1 = SubscrDefs.GetEnumerator();
			SubscriptionDef sd = null;
			tbSubscriptionRslt.Text = "";
			this.Update();
			try
			{
				while (e1.MoveNext())
				{
					sd = (SubscriptionDef) e1.Current;
					if (sd.SubscriptionHandle == cbSelHandle.Text)
					{
						string reqHandle;
						
						// The stored client request handle is passed by reference, so the service
						// call can update the local copy.
						reqHandle = sd.ClientReqHandle;
						srv = CreateServerInstance();
						statusBarAccess.Text = "Waiting for Service Reply";
						this.Update();
						srv.SubscriptionCancel(sd.SubscriptionHandle, ref reqHandle);
						statusBarAccess.Text = "";
						// The local entries are removed only after the cancel call returns; the
						// loop then breaks, since the enumerator must not continue after
						// SubscrDefs changes.
						cbSelHandle.Items.Remove(sd.SubscriptionHandle);
						cbSelHandle.SelectedIndex = cbSelHandle.Items.Count > 0 ? 0 : -1;
						SubscrDefs.Remove(sd);
						clSubsHandles.Items.Remove(sd.SubscriptionHandle);		//remove handle from refresh checked listbox
						break;
					}
				}
			}
			catch (System.Exception ex)
			{
				tbSubscriptionRslt.Text = ex.Message;
				statusBarAccess.Text = "";
				cbSelHandle.Items.Remove(sd.SubscriptionHandle);
				cbSelHandle.SelectedIndex = cbSelHandle.Items.Count > 0 ? 0 : -1;
				SubscrDefs.Remove(sd);
				clSubsHandles.Items.Remove(sd.SubscriptionHandle);		//remove handle from refresh checked listbox
			}

			// After removal, the controls are reloaded from whichever handle is now selected in
			// cbSelHandle, if any definition matches it.
			IEnumerator e1a = SubscrDefs.GetEnumerator();
			SubscriptionDef sdx = null;
			while (e1a.MoveNext())
			{
				sdx = (SubscriptionDef) e1a.Current;
				if (sdx.SubscriptionHandle == cbSelHandle.Text)
				{
					i = System.Convert.ToInt32(sdx.PingRate) / 1000;
					tbPingrate.Text = i.ToString();
					tbSamplingRate.Text = sdx.SamplingRate;
					tbDeadband.Text = sdx.DeadBand;
					cbBuffering.Checked = sdx.Buffering;
					cbValuesOnReturn.Checked = sdx.ValuesOnReturn;
					lvSubscriptionAdd.Items.Clear();
					foreach (xmldanet.xmlda.SubscribeRequestItem ix in sdx.sList.Items)
					{
						ListViewItem lvi;
						lvi = lvSubscriptionAdd.Items.Add(ix.ItemPath);
						lvi.SubItems.Add(ix.ItemName);
					}
					break;
				}
			}
		}

		//  Refresh
		// ***************************
		private void ButtonRefresh_Click(object sender, System.EventArgs e)
		{
			// A non-null RefreshAsyncState means a refresh reply is still pending, so no second
			// request is sent.
			if (RefreshAsyncState != null) 
			{
				tbRefreshRslt.Text = "Refresh Request active.\nWaiting for Reply";
				return;
			}
			xmldanet.xmlda.RequestOptions options = new xmldanet.xmlda.RequestOptions();
			options.ReturnItemTime = true;
			options.ReturnItemName = true;
			options.LocaleID = Options.config.LocaleID;
			options.ClientRequestHandle = Options.config.ClientHandle;

			try 
			{
				int i = 0;
				int j;
				// First pass counts checked handles to size the array; the second pass fills it in
				// list order.
				for (j = 0; j < clSubsHandles.Items.Count; j++) 
				{
					if (clSubsHandles.GetItemChecked(j))
					{
						i++;
					}
				}
				string[] subscriptionHandles;
				subscriptionHandles = new string[i];
				i = 0;
				for (j = 0; j < clSubsHandles.Items.Count; j++) 
				{
					if (clSubsHandles.GetItemChecked(j))
					{
						subscriptionHandles[i] = clSubsHandles.Items[j].ToString();
						i++;
					}
				}
				// With no handles checked, no service instance is created and lvRefresh is left
				// untouched.
				if (i==0){
					tbRefreshRslt.Text = "No subscription selected.";
					return;
				}
				srv = CreateServerInstance();
				// chkKeepOld lets new refresh rows append to earlier ones instead of replacing
				// them.
				if (!chkKeepOld.Checked)
				{
					lvRefresh.Items.Clear();
				}
				statusBarAccess.Text = "Waiting for Service Reply";
				tbRefreshRslt.Text = "";
				this.Update();
				// Create Time for MaxAge Refresh
				System.DateTime dtLocal;
				// The hold time box is in seconds and added to the current local time, e.g. 3
				// gives now plus 3 seconds.
				dtLocal = System.DateTime.Now.AddSeconds(System.Convert.ToInt32(tbHoldTime.Text,10));
				// The request time string doubles as the busy marker and as the async state, which
				// RefreshReply prints as the client request time.
				RefreshAsyncState = MsTimeString(System.DateTime.Now);
				AsyncCallback callback = new AsyncCallback(RefreshReply);
				tbRefreshRslt.Text = "Waiting for Refresh Reply";
				SubscrDefs.Find(subscriptionHandles[0]);
				// The call returns at once; RefreshReply receives the result through the callback.
				srv.BeginSubscriptionPolledRefresh(options, subscriptionHandles, dtLocal, true, System.Convert.ToInt32(tbWaitTime.Text), 
					cbAllItems.Checked, callback, RefreshAsyncState);
			}
			catch (System.Exception ex)
			{
				tbRefreshRslt.Text = ex.Message;
				statusBarAccess.Text = "";
			}
		}
		// async refresh callback
		private void RefreshReply(System.IAsyncResult ar)
		{
			// The callback can arrive on a worker thread, so it re-posts itself to the UI thread
			// with BeginInvoke and returns; the second pass does the work.
			if (this.InvokeRequired)
			{
				dlgRefreshReply cb;
				cb = new dlgRefreshReply(this.RefreshReply);
				this.BeginInvoke(cb, new object[] {ar});
				return;
			}
			try
			{
				SubscribePolledRefreshReplyItemList [] retval;
				OPCError[] errorlist;
				srv = CreateServerInstance();
				bool moreData;
				string[] invalids;
				// A new service instance is created to end the call, and the IAsyncResult is
				// passed to it.
				ReplyBase reply = srv.EndSubscriptionPolledRefresh(ar, out invalids, out retval, out errorlist, out moreData);
				System.DateTime dend = System.DateTime.Now;
				statusBarAccess.Text = "";

				string outtxt = "";
				outtxt += "Server State: \t\t"			+ reply.ServerState.ToString() + "\r\n";
				outtxt += "Client request at: \t\t"		+ ar.AsyncState.ToString() + "\r\n";
				outtxt += "Server received at: \t\t"	+ MsTimeString(reply.RcvTime) + "\r\n";
				outtxt += "Server replied at: \t\t"		+ MsTimeString(reply.ReplyTime) + "\r\n";
				outtxt +=  "Client received reply at: \t" + MsTimeString(dend) + "\r\n";
				// Clearing the marker lets the next manual or automatic refresh go out.
				RefreshAsyncState = null;
				if (invalids != null)
				{
					// Handles the server did not recognise are listed separately from the OPC
					// errors.
					foreach (string sh in invalids)
					{
						outtxt += "Unknown Handle  '" + sh + "'\r\n";
					}
				}
				if (errorlist != null)
				{
					foreach (xmldanet.xmlda.OPCError err in errorlist)
					{
						if (err != null)
							outtxt += err.ID.Name + "     " + err.Text + "\r\n";
					}
				}
				tbRefreshRslt.Text = outtxt;
				if (retval != null)
				{
					foreach (xmldanet.xmlda.SubscribePolledRefreshReplyItemList vl in retval)
					{
						if (vl != null)
						{
							foreach (xmldanet.xmlda.ItemValue val in vl.Items)
							{
								ListViewItem lvi;
								lvi = lvRefresh.Items.Add(val.ItemPath);
								lvi.SubItems.Add(val.ItemName);
								// The raw value object is kept in Tag so lvRefresh_Click can open
								// it in the value editor.
								lvi.Tag = val.Value;
								if (val.Value != null)
								{
									lvi.SubItems.Add(val.Value.ToString());
								}
								else 
								{
									lvi.SubItems.Add("");
								}
								if (val.ResultID != null)
								{
									lvi.SubItems.Add(val.ResultID.Name);
								}
								else
								{
									lvi.SubItems.Add("");
								}
								if (val.Quality != null)
								{
									lvi.SubItems.Add(val.Quality.QualityField.ToString());
								}
								else
								{
									// When the reply carries no quality element, the row shows
									// good quality.
									lvi.SubItems.Add(qualityBits.good.ToString());
								}
								if (val.TimestampSpecified)
								{
									lvi.SubItems.Add(MsTimeString(val.Timestamp));
								}
								else
								{
									lvi.SubItems.Add("");
								}
							}
						}
					}
				}
			}
			catch (System.Exception ex)
			{
				string strout = ex.Message;
				if (ex.InnerException != null)
				{
					strout += "\r\nInner Exception:\r\n" + ex.InnerException.Message;
				}
				tbRefreshRslt.Text = strout;
				statusBarAccess.Text = "";
			}
		}
		// Refresh view clear button
		private void btnRefreshClear_Click(object sender, System.EventArgs e)
		{
			lvRefresh.Items.Clear();
		}
		//
		// Start auto refresh
		private void chkAutoRefresh_CheckedChanged(object sender, System.EventArgs e)
		{
			if (chkAutoRefresh.Checked)	//start Thread
			{		
				// Each check starts a new worker thread; unchecking only sets the flag, which the
				// thread polls.
				stopAutoRefreshThread = false;
				Thread saRefresh = new Thread(new ThreadStart(AutoRefreshThread));
				saRefresh.Name = "Auto Refresh";
				saRefresh.Start();
				return;
			}
			stopAutoRefreshThread = true;
		}
		// Wait until end time elapsed
		private void AutoRefreshThread()
		{
			int i = 0;

		    while (! stopAutoRefreshThread)
			{
				// The interval is read each cycle, so changes take effect on the next wait; e.g.
				// 2.5 gives 2500 ms, which is 25 sleeps of 100 ms.
				float f = System.Convert.ToSingle(numAutoRefreshInterval.Value) * 1000.0F;
				int iv = System.Convert.ToInt32(f);
				while (i < iv)
				{
					// Sleeping in 100 ms steps lets the thread notice the stop flag within about
					// 100 ms instead of waiting out the whole interval.
					i += 100;		// ms
					if (stopAutoRefreshThread)
					{
						return;
					}
					Thread.Sleep(100);
				}
				i = 0;
				// A poll is skipped when an earlier refresh is still outstanding, and the next
				// interval starts over.
				if (RefreshAsyncState == null)
				{
					ForcePoll();
				}
			}
		}
		/// <summary>
		/// Moves the refresh click onto the UI thread, since ButtonRefresh_Click reads and writes
		/// controls.
		/// </summary>
		private  void ForcePoll()
		{
			if (this.InvokeRequired)
			{
				this.BeginInvoke(new dlgForcePoll(ForcePoll));
				return;
			}

			ButtonRefresh_Click(this, new System.EventArgs());
		}
		// Cancel Refresh (if active)
		private void ButtonRefreshCancel_Click(object sender, System.EventArgs e)
		{
			// Only the local marker is cleared, so a new refresh can start; the pending reply is
			// still handled by RefreshReply when it arrives.
			RefreshAsyncState = null;
			tbRefreshRslt.Text = "Refresh Request cancelled";
		}

		// *****************************************
		// view value after Refresh
		private void lvRefresh_Click(object sender, System.EventArgs e)
		{
			// Takes the first selected row. Rows without a Tag, such as those added at subscribe
			// time, open no editor.
			if (lvRefresh.SelectedIndices != null)
				{
				int ni;
				ni = lvRefresh.SelectedIndices[0];
				object val;
				val = lvRefresh.Items[ni].Tag;
				if (val != null)
				{
					EditObjectValue editVal = new EditObjectValue(val);
					editVal.Location = this.Location + new System.Drawing.Size(50, 50);
					editVal.ShowDialog();
					return;
				}
			}
		}
		private void tbSubsHandles_Click(object sender, System.EventArgs e)
		{
		
		}
		
		//*************************************************************
		// OPC Interface - GetProperties

		private void ButtonGetProperties_Click(object sender, System.EventArgs e)
		{

			XmlQualifiedName [] propids;
			// propids is null when nothing is checked; the request may still go out if all
			// properties are requested.
			int n = GetPropertyIdsDef(out propids);
			if ((n == 0) && 
				(! this.cbAllProperties.Checked))
			{
				this.tbGetPropertiesResult.Text = "No Properties selected.";
				return;
			}

			System.Collections.ArrayList als = new ArrayList();
			ItemIdentifier ii;
			foreach(ListViewItem item in lvProperties.Items)
			{
				// Rows with an empty name column are skipped, so a list that has only those rows
				// counts as having no items.
				if (item.SubItems[1].Text != "")
				{
					ii = new ItemIdentifier();
					ii.ItemPath = item.Text;
					ii.ItemName = item.SubItems[1].Text;
					als.Add(ii);
				}
			}
			if (als.Count == 0 )
			{
				tbGetPropertiesResult.Text = "No Items defined.";
				return;
			}
			ItemIdentifier [] itemIds = (ItemIdentifier []) als.ToArray(typeof(xmldanet.xmlda.ItemIdentifier));

			statusBarAccess.Text = "Waiting for Service Reply";
			tbGetPropertiesResult.Text = "";
			this.Update();
			try
			{
				PropertyReplyList [] properties;
				OPCError [] errorlist;
				srv = CreateServerInstance();
				// The item list is cleared before the call because the reply is listed back into
				// the same view.
				lvProperties.Items.Clear();

				ReplyBase reply;
				reply = srv.GetProperties(itemIds, propids, Options.config.LocaleID, Options.config.ClientHandle, 
					null, cbAllProperties.Checked, cbPropertyValues.Checked, true, out properties, out errorlist);				
				System.DateTime dend = System.DateTime.Now;
				statusBarAccess.Text = "";
				string outtxt = "";
				outtxt += "Server State: \t\t" + reply.ServerState.ToString() + "\r\n";
				outtxt += "Server received at: \t\t" + MsTimeString(reply.RcvTime) + "\r\n";
				outtxt +=  "Server replied at: \t\t" + MsTimeString(reply.ReplyTime) + "\r\n";
				outtxt +=  "Client received reply at: \t" + MsTimeString(dend) + "\r\n";
				int i = 0;
				// Replies are matched to requested items by position, and each reply is stamped
				// with that item's path and name for display.
				foreach(PropertyReplyList ix in properties)
				{
					ix.ItemName = itemIds[i].ItemName;
					ix.ItemPath = itemIds[i].ItemPath;
					i++;
				}
				if (errorlist != null)
				{
					foreach (xmldanet.xmlda.OPCError err in errorlist)
					{
						if (err != null)
							outtxt += err.ID.Name + "     " + err.Text + "\r\n";
					}
				}
				tbGetPropertiesResult.Text = outtxt;
				PropertyData.ListProperties(ref lvProperties, properties);
			}
			catch (System.Exception ex)
			{
				string strout = ex.Message;
				if (ex.InnerException != null)
				{
					strout += "\r\nInner Exception:\r\n" + ex.InnerException.Message;
				}
				tbGetPropertiesResult.Text = strout;
				statusBarAccess.Text = "";
			}
		}
	
		/// <summary>
		/// Counts the checked property IDs, then converts each checked entry to a qualified name
		/// through PropertyNames.getQName, keeping list order. It returns the count, with PropIds
		/// null when the count is zero.
		/// </summary>
		public int GetPropertyIdsDef(out XmlQualifiedName [] PropIds)
		{
			int j = 0;
			int i;
			for (i = 0; i < clbPropertyIds.Items.Count; i++)
			{
				if (clbPropertyIds.GetItemChecked(i))
				{
					j++;
				}
			}
			if (j > 0)
			{
				PropIds = new XmlQualifiedName[j];
				j = 0;
				for (i = 0; i < clbPropertyIds.Items.Count; i++)
				{
					if (clbPropertyIds.GetItemChecked(i))
					{
						PropIds[j] = PropertyNames.getQName(clbPropertyIds.Items[i].ToString());
						j++;
					}
				}
			}
			else
			{
				PropIds = null;
			}
			return j;

		}


		// pop up menu
		private void lvProperties_ColClick(object sender, System.Windows.Forms.ColumnClickEventArgs e)
		{
			// Clicking the path or name column opens the item context menu; other columns do
			// nothing.
			switch (e.Column)
			{
				case 0:
				case 1:
					ctxGetProperties.Show(lvProperties, new System.Drawing.Point(20,5));
					return;
				default:
					return;
			}
		}
		// clear item list
		private void menuGetPropClear_Click(object sender, System.EventArgs e)
		{
			lvProperties.Items.Clear();
		}
		// add list item
		private void menuGetPropAdd_Click(object sender, System.EventArgs e)
		{
			ListViewItem test;
			// Adds a placeholder row with empty path and name "new", which the user edits through
			// GetPropChangeItem.
			test = lvProperties.Items.Add("", 0);
			test.SubItems.Add("new");
		}
		// change item entry under cursor
		private void lvProperties_Click(object sender, System.EventArgs e)
		{
			if (lvProperties.SelectedIndices != null)
			{
				// The list view is passed by reference with the selected index, so the dialog can
				// edit that row directly.
				GetPropChangeItem testPanel = new GetPropChangeItem(ref lvProperties, lvProperties.SelectedIndices[0]);
				testPanel.Location = this.Location + new System.Drawing.Size(50, 350);
				testPanel.ShowDialog();
			}
		}
		private void lvGetPropItem_Click(object sender, System.EventArgs e)
		{
			if (lvProperties.SelectedIndices != null)
			{
				GetPropChangeItem testPanel = new GetPropChangeItem(ref lvProperties, lvProperties.SelectedIndices[0]);
				testPanel.Location = this.Location + new System.Drawing.Size(100, 250);
				testPanel.ShowDialog();
			}
		}

		//*************************************************************
		// COM / Web Service

		private void cbBrowseProperties_CheckedChanged(object sender, System.EventArgs e)
		{
			// When checked, the GetProperties page is brought forward with an empty item list.
			if (cbBrowseProperties.Checked)
			{
			tpGetProperties.BringToFront();
			lvProperties.Items.Clear();
			tpGetProperties.Show(); 
		}
		}
		//
		private void btnBrowseTree_Click(object sender, System.EventArgs e)
		{
			tvBrowseTree.Nodes.Clear(); 
			lvBrowseItems.Items.Clear(); 
			// The previous ShowBrowseTreeList is disposed before a new one is bound to the same
			// tree and list views.
			if (btl != null)
			{
				btl.Dispose();
			}
			try
			{
				statusBarAccess.Text = "Waiting for Service Reply";
				srv = CreateServerInstance();

				btl = new ShowBrowseTreeList(srv, tvBrowseTree, lvBrowseItems);
				// Unchecking keeps one-level browsing; checking has the whole tree browsed
				// initially.
				if (chkBrowseAllInitially.Checked)
				{
					btl.BrowseModeOneLevel = false;
				}
				OPCError[] err;
				err = btl.Show(GetServiceURL());
				statusBarAccess.Text = "";
				if (err != null)
				{
					// Only the first returned error is shown.
					MessageBox.Show(err[0].Text, "Error at browsing the item tree");
				}
			}
			catch (Exception ex)
			{
				statusBarAccess.Text = "";
				MessageBox.Show(ex.Message, "Error at browsing the item tree");
			}
			}
		//
		private void tvBrowseTree_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			TreeView tv = (TreeView) sender;
			// The node under the cursor is selected first, because the branch menu commands act on
			// SelectedNode.
			TreeNode node = tv.GetNodeAt(e.X, e.Y);
			if (node != null)
			{
				tv.SelectedNode = node;
			}

			if (e.Button == MouseButtons.Right)
			{ 
				ctxSelectedBranches.Show(this.tvBrowseTree, new Point(10,120));
			}
		}
		//
		private void lvBrowseItems_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e)
		{
			if (e.Button == MouseButtons.Right)
			{ 
				ctxSelectedItems.Show(this.lvBrowseItems, new Point(10,-120));
			}
		}
		//
		private void miCopyRWList_Click(object sender, System.EventArgs e)
		{
			// Each Copy handler clears its target list and then runs the matching Add handler, so
			// copy means replace and add means append.
			lvRWData.Items.Clear();
			miAddRWList_Click(sender, e);
		}
		private void miAddRWList_Click(object sender, System.EventArgs e)
		{
			ListView.SelectedListViewItemCollection items = this.lvBrowseItems.SelectedItems;
			BrowseElement obj;
			ListViewItem lvi;
			ListViewItem item;

			foreach (ListViewItem ix in items)
			{
				// Every row in lvBrowseItems must carry a BrowseElement in Tag for this cast to
				// succeed.
				obj = (BrowseElement) ix.Tag;
				lvi = new ListViewItem(obj.ItemPath);
				item = this.lvRWData.Items.Add(lvi);
				item.SubItems.Add(obj.ItemName);
			}
		}
		private void miCopyWList_Click(object sender, System.EventArgs e)
		{
			lvWData.Items.Clear();
			miAddWList_Click(sender, e);
		}
		private void miAddWList_Click(object sender, System.EventArgs e)
		{
			ListView.SelectedListViewItemCollection items = this.lvBrowseItems.SelectedItems;
			BrowseElement obj;
			ListViewItem lvi;
			ListViewItem item;
			foreach (ListViewItem ix in items)
			{
				obj = (BrowseElement) ix.Tag;
				lvi = new ListViewItem(obj.ItemPath);
				item = this.lvWData.Items.Add(lvi);
				item.SubItems.Add(obj.ItemName);
			}
		}
		private void miCopySubscrList_Click(object sender, System.EventArgs e)
		{
			lvSubscriptionAdd.Items.Clear();
			miAddSubscrList_Click(sender, e);
		}
		private void miAddSubscrList_Click(object sender, System.EventArgs e)
		{
			ListView.SelectedListViewItemCollection items = this.lvBrowseItems.SelectedItems;
			BrowseElement obj;
			ListViewItem lvi;
			ListViewItem item;

			foreach (ListViewItem ix in items)
			{
				obj = (BrowseElement) ix.Tag;
				lvi = new ListViewItem(obj.ItemPath);
				item = this.lvSubscriptionAdd.Items.Add(lvi);
				item.SubItems.Add(obj.ItemName);
			}
		}
		private void miCopyPropertyList_Click(object sender, System.EventArgs e)
		{
			lvProperties.Items.Clear();
			miAddPropertyList_Click(sender, e);
		}
		private void miAddPropertyList_Click(object sender, System.EventArgs e)
		{
			ListView.SelectedListViewItemCollection items = this.lvBrowseItems.SelectedItems;
			BrowseElement obj;
			ListViewItem lvi;
			ListViewItem item;

			foreach (ListViewItem ix in items)
			{
				obj = (BrowseElement) ix.Tag;
				lvi = new ListViewItem(obj.ItemPath);
				item = this.lvProperties.Items.Add(lvi);
				item.SubItems.Add(obj.ItemName);
			}
		}
		//
		private void miBrCopyRead_Click(object sender, System.EventArgs e)
		{
			lvRWData.Items.Clear();
			miBrAddRead_Click(sender, e);
		}
		private void miBrAddRead_Click(object sender, System.EventArgs e)
		{
			TreeNode tn = tvBrowseTree.SelectedNode;
			// The selected tree node's branch items are appended as path and name rows to the
			// read/write list.
			BrowseElement[] brse = getBranchItems(tn);
			foreach (BrowseElement on in brse)
			{
				ListViewItem lvi;
				lvi = this.lvRWData.Items.Add(on.ItemPath);
				lvi.SubItems.Add(on.ItemName);
			}
		}
		//
		private void miBrCopyWrite_Click(object sender, System.EventArgs e)
		{
			lvWData.Items.Clear();
			miBrAddWrite_Click(sender, e);
		}
		private void miBrAddWrite_Click(object sender, System.EventArgs e)
		{
			TreeNode tn;
			tn = this.tvBrowseTree.SelectedNode;
			// Same as the read variant, but the rows go to the write list.
			BrowseElement[] brse = getBranchItems(tn);
			foreach (BrowseElement on in brse)
			{
				ListViewItem lvi;
				lvi = this.lvWData.Items.Add(on.ItemPath);
				lvi.SubItems.Add(on.ItemName);
			}
		}
		//
		private void miBrCopySubscr_Click(object sender, System.EventArgs e)
		{
			lvSubscriptionAdd.Items.Clear();
			miBrAddSubscr_Click(sender, e);
		}
		private void miBrAddSubscr_Click(object sender, System.EventArgs e)
		{
			TreeNode tn;
			tn = this.tvBrowseTree.SelectedNode;
			// Rows appended here become the request items on the next subscribe.
			BrowseElement[] brse = getBranchItems(tn);
			foreach (BrowseElement on in brse)
			{
				ListViewItem lvi;
				lvi = this.lvSubscriptionAdd.Items.Add(on.ItemPath);
				lvi.SubItems.Add(on.ItemName);
			}
		}
		//
		private void miBrCopyProp_Click(object sender, System.EventArgs e)
		{
			lvProperties.Items.Clear();
			miBrAddProp_Click(sender, e);
		}
		private void miBrAddProp_Click(object sender, System.EventArgs e)
		{
			TreeNode tn;
			tn = this.tvBrowseTree.SelectedNode;
			// Rows appended here are sent as items on the next GetProperties call.
			BrowseElement[] brse = getBranchItems(tn);
			foreach (BrowseElement on in brse)
			{
				ListViewItem lvi;
				lvi = this.lvProperties.Items.Add(on.ItemPath);
				lvi.SubItems.Add(on.ItemName);
			}
		}		 
	}
 }
