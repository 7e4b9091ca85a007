/*
 * Answers XML-DA requests by forwarding them to one OPC DA server connection, which Server() opens
 * on first use under srvLock and Release() drops after a failed call, so the next call connects
 * again. Read and Write each build a temporary OPC group, act on each requested item, and remove
 * the group in finally. Subscribe puts items into shared groups kept in SubsGroups, one per
 * sampling rate and deadband, whose DataChanged handlers update the UpdItems and signal
 * changeEvent. It then registers the subscription in ClientLists under a generated handle.
 * SubscriptionPolledRefresh waits on that event and drains the changed values, while a one-second
 * timer cancels subscriptions whose ping counter ran out and releases an idle connection.
 */
using System;
using System.Collections;
using System.Threading;
using System.Xml;
using System.Text.RegularExpressions;
using xmldanet.xmlda;
using OPCDA.NET;

namespace opcxml
{
	/// <summary>
	/// The XML-DA to OPC DA gateway: serves the XML-DA methods from an OPC DA server reached
	/// through OPCDA.NET. The server is named by a URL, opcda://host/ProgID (the query part, e.g.
	/// ?User=..&Password=.., is not used for the connection).
	/// </summary>
	public class daGateway : IDisposable
	{
		/// <summary>
		/// Host and ProgID come from the constructor's URL; each keeps its built-in default when
		/// the URL leaves that part empty.
		/// </summary>
		private string host;
		private string progId;
		/// <summary>
		/// Null means not connected; Server() and Release() change it only while holding srvLock.
		/// </summary>
		private OpcServer Srv = null;
		private object srvLock = new object();
		/// <summary>
		/// Reported as StartTime by GetStatus.
		/// </summary>
		private DateTime startTime = DateTime.Now;
		/// <summary>
		/// Refreshed by every Server() call and every poll; PingCheck measures idle time from it.
		/// </summary>
		private DateTime lastCall = DateTime.Now;
		/// <summary>
		/// Incremented with Interlocked, so concurrent Subscribe calls get distinct handles such as
		/// "Sub1", "Sub2".
		/// </summary>
		private int subHandleCtr = 0;
		/// <summary>
		/// Fires PingCheck every 1000 ms, first after 1000 ms; Dispose stops it.
		/// </summary>
		private Timer pingTimer;
		/// <summary>
		/// Auto-reset: set by every subscription group's DataChanged handler and waited on by
		/// SubscriptionPolledRefresh, so one Set wakes one waiting poll.
		/// </summary>
		private AutoResetEvent changeEvent = new AutoResetEvent(false);

		/// <summary>
		/// Shared by all subscriptions: one entry per distinct pair of sampling rate and deadband.
		/// </summary>
		internal SubsOpcGroupCollection SubsGroups = new SubsOpcGroupCollection();
		/// <summary>
		/// Active subscriptions, found by handle when polling and cancelling, and scanned by
		/// PingCheck.
		/// </summary>
		internal ClientItemListCollection ClientLists = new ClientItemListCollection();

		/// <summary>Seconds without calls and subscriptions after which the OPC DA server is released.</summary>
		public int DisconnectIdleTime = 60;
		/// <summary>Milliseconds to wait after the OPC DA server was connected.</summary>
		public int WaitAfterConnect = 0;
		/// <summary>Milliseconds to wait after items were added to an OPC group.</summary>
		public int WaitAfterAddItems = 0;
		/// <summary>Reads go to the device instead of the cache.</summary>
		public bool ReadFromDevice = false;

		public daGateway(string url)
		{
			host = "127.0.0.1";
			progId = "BF315OPCProvider";
			if (url != null)
			{
				// The query goes first so that a '/' inside its values never splits host from
				// ProgID.
				int q = url.IndexOf('?');
				if (q >= 0) url = url.Substring(0, q);
				int p = url.IndexOf("://");
				if (p >= 0) url = url.Substring(p + 3);
				// At most two parts: "h1/a/b" gives the host "h1" and the ProgID "a/b".
				string[] parts = url.Split(new char[] { '/' }, 2);
				if (parts.Length == 2)
				{
					if (parts[0] != "") host = parts[0];
					if (parts[1].Trim('/') != "") progId = parts[1].Trim('/');
				}
				else if (parts[0] != "")
				{
					// Text without any '/' is taken as the ProgID alone.
					progId = parts[0];
				}
			}
			pingTimer = new Timer(new TimerCallback(PingCheck), null, 1000, 1000);
		}

		// ------------------------------------------------------------------ helpers

		/// <summary>The connected OPC DA server (connected on first use).</summary>
		private OpcServer Server()
		{
			// The lock spans the whole connect, so concurrent first calls create a single
			// connection.
			lock (srvLock)
			{
				lastCall = DateTime.Now;
				if (Srv == null)
				{
					OpcServer s = new OpcServer();
					int res = s.Connect(host, progId);
					// On failure Srv stays null and the exception reaches the caller's catch, so
					// the next call tries to connect again.
					if (res != ResultCode.S_OK) throw new Exception("Cannot connect the OPC DA server " + progId + " on " + host);
					// The sleep runs inside the lock, so other callers also wait until the settle
					// time is over.
					if (WaitAfterConnect > 0) Thread.Sleep(WaitAfterConnect);
					Srv = s;
				}
				return Srv;
			}
		}

		/// <summary>Drops the connection after a failed call, so the next call connects again.</summary>
		private void Release()
		{
			lock (srvLock)
			{
				// Disconnect errors are swallowed so that Srv is always cleared and a later call
				// can reconnect.
				if (Srv != null) try { Srv.Disconnect(); } catch (Exception) { }
				Srv = null;
			}
		}

		private static ReplyBase NewReply(DateTime rcv, string clientRequestHandle, string localeID)
		{
			ReplyBase r = new ReplyBase();
			r.RcvTime = rcv;
			r.ClientRequestHandle = clientRequestHandle;
			// The revised locale is "en-us", the one locale listed in GetStatus, and it is set
			// only when the client sent a locale.
			r.RevisedLocaleID = (localeID == null || localeID == "") ? null : "en-us";
			r.ServerState = serverState.running;
			return r;
		}

		/// <summary>
		/// The item's own path overrides the list path and is joined with no separator, e.g. path
		/// "Dev1." and name "Temp" give "Dev1.Temp"; with both paths null the ID is just "Temp".
		/// </summary>
		private static string ItemID(string itemPath, string listPath, string itemName)
		{
			string path = itemPath != null ? itemPath : listPath;
			return (path == null ? "" : path) + itemName;
		}

		private static void Fill(ItemValue v, RequestOptions o, string itemPath, string itemName, OPCItemState s,
			ref OPCError[] Errors)
		{
			if (o.ReturnItemName) v.ItemName = itemName;
			if (o.ReturnItemPath) v.ItemPath = itemPath;
			// A failed item gets only its ResultID (and the requested name and path), no value,
			// quality or time.
			if (s.Error != ResultCode.S_OK)
			{
				v.ResultID = OpcErrorCode.AddErrorID(s.Error, ref Errors, o.LocaleID);
				return;
			}
			v.Value = s.DataValue;
			SubsHlp.HndQuality(s.Quality, ref v);
			if (o.ReturnItemTime)
			{
				// The OPC timestamp is a FILETIME count, converted to local time.
				v.Timestamp = DateTime.FromFileTime(s.TimeStamp);
				v.TimestampSpecified = true;
			}
		}

		/// <summary>
		/// Lets callers omit the options; they then get the defaults of a new RequestOptions.
		/// </summary>
		private static RequestOptions Opt(RequestOptions o)
		{
			return o == null ? new RequestOptions() : o;
		}

		/// <summary>
		/// A temporary OPC group (Read, Write) holding the items of the item IDs. g is set as soon as the
		/// group stands, so the caller removes it even when adding the items fails.
		/// </summary>
		private OPCItemResult[] AddTempItems(string name, string[] ids, ref OpcGroup g)
		{
			// Inactive group with rate 0 and deadband 0; res[i] matches ids[i] by position, and
			// the client handle is the index i.
			Server().AddGroup(name, false, 0, 0, out g);
			OPCItemDef[] defs = new OPCItemDef[ids.Length];
			for (int i = 0; i < ids.Length; i++)
				defs[i] = new OPCItemDef(ids[i], true, i);
			OPCItemResult[] res;
			g.AddItems(defs, out res);
			// The pause runs after every add, before the first read or write.
			if (WaitAfterAddItems > 0) Thread.Sleep(WaitAfterAddItems);
			return res;
		}

		/// <summary>A failed Read or Write: the connection is dropped and each item (client handle) replies E_FAIL.</summary>
		private void Failed(ReplyBase r, ReplyItemList RItemList, string[] handles, string localeID, ref OPCError[] Errors)
		{
			// Overwrites every slot, including ones filled before the exception, so the reply
			// holds one E_FAIL per requested client handle.
			Release();
			r.ServerState = serverState.commFault;
			for (int i = 0; i < handles.Length; i++)
			{
				RItemList.Items[i] = new ItemValue();
				RItemList.Items[i].ClientItemHandle = handles[i];
				RItemList.Items[i].ResultID = OpcErrorCode.AddErrorID("E_FAIL", ref Errors, localeID);
			}
		}

		// ------------------------------------------------------------------ GetStatus

		public ReplyBase GetStatus(string LocaleID, string ClientRequestHandle, out ServerStatus Status)
		{
			// The status is built even when the server is unreachable; only ServerState and
			// StatusInfo depend on the connection.
			ReplyBase r = NewReply(DateTime.Now, ClientRequestHandle, LocaleID);
			Status = new ServerStatus();
			Status.VendorInfo = "XML-DA to OPC DA gateway (" + progId + " on " + host + ")";
			Status.ProductVersion = "1.0";
			Status.StartTime = startTime;
			Status.SupportedLocaleIDs = new string[] { "en-us" };
			Status.SupportedInterfaceVersions = new interfaceVersion[] { interfaceVersion.XML_DA_Version_1_0 };
			try
			{
				SERVERSTATUS st;
				Server().GetStatus(out st);
				switch (st.eServerState)
				{
					case OPCSERVERSTATE.OPC_STATUS_RUNNING: r.ServerState = serverState.running; Status.StatusInfo = "Running"; break;
					case OPCSERVERSTATE.OPC_STATUS_FAILED: r.ServerState = serverState.failed; Status.StatusInfo = "Failed"; break;
					case OPCSERVERSTATE.OPC_STATUS_NOCONFIG: r.ServerState = serverState.noConfig; Status.StatusInfo = "No configuration"; break;
					case OPCSERVERSTATE.OPC_STATUS_SUSPENDED: r.ServerState = serverState.suspended; Status.StatusInfo = "Suspended"; break;
					case OPCSERVERSTATE.OPC_STATUS_TEST: r.ServerState = serverState.test; Status.StatusInfo = "Test"; break;
					// An unrecognised state is reported as a communication fault and drops the
					// connection, so the next call reconnects.
					default: r.ServerState = serverState.commFault; Status.StatusInfo = "Communication fault"; Release(); break;
				}
			}
			catch (Exception ex)
			{
				// A connection failure is returned as commFault with the message in StatusInfo
				// instead of being thrown.
				Release();
				r.ServerState = serverState.commFault;
				Status.StatusInfo = "Not connected: " + ex.Message;
			}
			r.ReplyTime = DateTime.Now;
			return r;
		}

		// ------------------------------------------------------------------ Read

		public ReplyBase Read(RequestOptions Options, ReadRequestItemList ItemList, out ReplyItemList RItemList,
			out OPCError[] Errors)
		{
			Options = Opt(Options);
			ReplyBase r = NewReply(DateTime.Now, Options.ClientRequestHandle, Options.LocaleID);
			Errors = null;
			RItemList = new ReplyItemList();
			// A missing list or item array is treated as empty.
			ReadRequestItem[] items = ItemList == null || ItemList.Items == null ? new ReadRequestItem[0] : ItemList.Items;
			RItemList.Items = new ItemValue[items.Length];
			string[] ids = new string[items.Length], handles = new string[items.Length];
			for (int i = 0; i < items.Length; i++)
			{
				ids[i] = ItemID(items[i].ItemPath, ItemList.ItemPath, items[i].ItemName);
				handles[i] = items[i].ClientItemHandle;
			}
			OpcGroup g = null;
			try
			{
				OPCItemResult[] res = AddTempItems("XmlDaRead", ids, ref g);
				// The device is read when the gateway is configured to do so or when the client
				// sets MaxAge to 0; otherwise the cache is read.
				OPCDATASOURCE src = (ReadFromDevice || (ItemList.MaxAgeSpecified && ItemList.MaxAge == 0))
					? OPCDATASOURCE.OPC_DS_DEVICE : OPCDATASOURCE.OPC_DS_CACHE;
				for (int i = 0; i < items.Length; i++)
				{
					ItemValue v = new ItemValue();
					v.ClientItemHandle = items[i].ClientItemHandle;
					OPCItemState st;
					// An item the server would not add gets its add error and is not read.
					if (res[i].Error != ResultCode.S_OK)
					{
						st = new OPCItemState();
						st.Error = res[i].Error;
					}
					else
					{
						OPCItemState[] sts;
						// One read call per item, so each item's state maps directly to its own
						// reply slot.
						g.Read(src, new int[] { res[i].HandleServer }, out sts);
						st = sts[0];
					}
					Fill(v, Options, items[i].ItemPath, items[i].ItemName, st, ref Errors);
					RItemList.Items[i] = v;
				}
			}
			catch (Exception)
			{
				// Any exception turns the whole reply into per-item E_FAIL and drops the
				// connection.
				Failed(r, RItemList, handles, Options.LocaleID, ref Errors);
			}
			finally
			{
				// The temporary group is removed on every path, including failures after it was
				// created.
				if (g != null) g.Remove(true);
			}
			r.ReplyTime = DateTime.Now;
			return r;
		}

		// ------------------------------------------------------------------ Write

		public ReplyBase Write(RequestOptions Options, WriteRequestItemList ItemList, bool ReturnValuesOnReply,
			out ReplyItemList RItemList, out OPCError[] Errors)
		{
			Options = Opt(Options);
			ReplyBase r = NewReply(DateTime.Now, Options.ClientRequestHandle, Options.LocaleID);
			Errors = null;
			RItemList = new ReplyItemList();
			ItemValue[] items = ItemList == null || ItemList.Items == null ? new ItemValue[0] : ItemList.Items;
			RItemList.Items = new ItemValue[items.Length];
			string[] ids = new string[items.Length], handles = new string[items.Length];
			for (int i = 0; i < items.Length; i++)
			{
				ids[i] = ItemID(items[i].ItemPath, ItemList.ItemPath, items[i].ItemName);
				handles[i] = items[i].ClientItemHandle;
			}
			OpcGroup g = null;
			try
			{
				OPCItemResult[] res = AddTempItems("XmlDaWrite", ids, ref g);
				for (int i = 0; i < items.Length; i++)
				{
					ItemValue v = new ItemValue();
					v.ClientItemHandle = items[i].ClientItemHandle;
					if (Options.ReturnItemName) v.ItemName = items[i].ItemName;
					if (Options.ReturnItemPath) v.ItemPath = items[i].ItemPath;
					// The add error wins; only when the add succeeded is the write error used
					// instead.
					int err = res[i].Error;
					if (err == ResultCode.S_OK)
					{
						int[] errs;
						g.Write(new int[] { res[i].HandleServer }, new object[] { items[i].Value }, out errs);
						err = errs[0];
					}
					if (err != ResultCode.S_OK)
					{
						v.ResultID = OpcErrorCode.AddErrorID(err, ref Errors, Options.LocaleID);
					}
					else if (ReturnValuesOnReply)
					{
						OPCItemState[] sts;
						// With ReturnValuesOnReply a written item is read back from the device, so
						// the reply shows the value the server now holds.
						g.Read(OPCDATASOURCE.OPC_DS_DEVICE, new int[] { res[i].HandleServer }, out sts);
						Fill(v, Options, items[i].ItemPath, items[i].ItemName, sts[0], ref Errors);
					}
					RItemList.Items[i] = v;
				}
			}
			catch (Exception)
			{
				Failed(r, RItemList, handles, Options.LocaleID, ref Errors);
			}
			finally
			{
				if (g != null) g.Remove(true);
			}
			r.ReplyTime = DateTime.Now;
			return r;
		}

		// ------------------------------------------------------------------ Subscribe

		/// <summary>
		/// The subscription group of a sampling rate and deadband (created on first use). Called
		/// with SubsGroups locked.
		/// </summary>
		private SubsOpcGroup GetGroup(OpcServer s, int rate, double deadband)
		{
			// Groups match on exact rate and deadband: two items at 1000 ms and deadband 0 share
			// one group, one at 500 ms gets another.
			foreach (SubsOpcGroup sg in SubsGroups)
				if (sg.SamplingRate == rate && sg.Deadband == deadband) return sg;
			SubsOpcGroup grp = new SubsOpcGroup();
			grp.gWay = this;
			grp.SamplingRate = rate;
			grp.Deadband = deadband;
			grp.Items = new UpdItemCollection();
			OpcGroup og;
			// The name carries only the rate, so groups that differ only in deadband get the same
			// name.
			s.AddGroup("XmlDaSubscription" + rate, false, rate, (float)deadband, out og);
			grp.OpcGrp = og;
			// The handler runs on OPC callbacks, concurrently with the request methods.
			og.DataChanged += new DataChangeEventHandler(delegate(object sender, DataChangeEventArgs e)
			{
				foreach (OPCItemState st in e.sts)
				{
					UpdItem u = null;
					// HandleClient is the item's index in grp.Items, passed as client handle in
					// Subscribe; it is bounds-checked and a freed slot gives null and is skipped.
					if (st.HandleClient >= 0 && st.HandleClient < grp.Items.Length) u = grp.Items.Item(st.HandleClient);
					if (u != null) u.ChangeValue(st);
				}
				// Set once per callback batch to wake a poll waiting for changes.
				changeEvent.Set();
			});
			// Activated only after the handler is attached, so the first updates already reach the
			// items.
			og.Active = true;
			grp.DataChangeEnabled = true;
			// Added to the collection only once the OPC group is fully set up.
			SubsGroups.Add(grp);
			return grp;
		}

		public ReplyBase Subscribe(RequestOptions Options, SubscribeRequestItemList ItemList, bool ReturnValuesOnReply,
			int SubscriptionPingRate, out SubscribeReplyItemList RItemList, out OPCError[] Errors,
			out string ServerSubHandle)
		{
			Options = Opt(Options);
			ReplyBase r = NewReply(DateTime.Now, Options.ClientRequestHandle, Options.LocaleID);
			Errors = null;
			ServerSubHandle = null;
			RItemList = new SubscribeReplyItemList();
			SubscribeRequestItem[] items = ItemList == null || ItemList.Items == null ? new SubscribeRequestItem[0] : ItemList.Items;
			RItemList.Items = new SubscribeItemValue[items.Length];
			ArrayList valid = new ArrayList();
			try
			{
				OpcServer s = Server();
				for (int i = 0; i < items.Length; i++)
				{
					SubscribeRequestItem it = items[i];
					// Precedence: the item's rate, then the list's, then 1000 ms; deadband and
					// buffering follow the same order with 0 and false as defaults.
					int rate = it.RequestedSamplingRateSpecified ? it.RequestedSamplingRate
						: (ItemList.RequestedSamplingRateSpecified ? ItemList.RequestedSamplingRate : 1000);
					double deadband = it.DeadbandSpecified ? it.Deadband : (ItemList.DeadbandSpecified ? ItemList.Deadband : 0);
					bool buffering = it.EnableBufferingSpecified ? it.EnableBuffering
						: (ItemList.EnableBufferingSpecified && ItemList.EnableBuffering);

					// Lookup and creation run under one lock, so two requests for the same rate
					// and deadband cannot create two groups.
					SubsGroups.Lock();
					SubsOpcGroup grp;
					try { grp = GetGroup(s, rate, deadband); }
					finally { SubsGroups.Unlock(); }

					UpdItem u = new UpdItem();
					u.ReqType = it.ReqType != null ? it.ReqType : ItemList.ReqType;
					u.Deadband = deadband;
					u.DeadbandSpecified = it.DeadbandSpecified || ItemList.DeadbandSpecified;
					// UpdateRate is the rate the server granted, which may differ from the
					// requested one.
					u.EffSamplingrate = grp.OpcGrp.UpdateRate;
					u.EnableBuffering = buffering;
					// Buffered items keep up to 100 values between polls.
					if (buffering) u.BufferValues = new RingBuffer(100);
					u.OwnerGroup = grp;
					u.Value = new ItemValue();
					u.Value.ClientItemHandle = it.ClientItemHandle;
					u.Value.ItemName = it.ItemName;
					u.Value.ItemPath = it.ItemPath;
					// Stored before AddItems because its index becomes the client handle the
					// DataChanged handler uses to find it.
					u.OwnerGroupIndex = grp.Items.Add(u);

					OPCItemResult[] res;
					grp.OpcGrp.AddItems(new OPCItemDef[] { new OPCItemDef(ItemID(it.ItemPath, ItemList.ItemPath, it.ItemName), true, u.OwnerGroupIndex) }, out res);
					u.OpcItem = res[0];

					SubscribeItemValue siv = new SubscribeItemValue();
					siv.ItemValue = new ItemValue();
					siv.ItemValue.ClientItemHandle = it.ClientItemHandle;
					// A revised rate is reported only when the server changed the requested one.
					if (u.EffSamplingrate != rate)
					{
						siv.RevisedSamplingRate = u.EffSamplingrate;
						siv.RevisedSamplingRateSpecified = true;
					}
					// A failed add frees the item's slot and leaves it out of the subscription;
					// the reply gives that item its error.
					if (res[0].Error != ResultCode.S_OK)
					{
						grp.Items.Remove(u);
						siv.ItemValue.ResultID = OpcErrorCode.AddErrorID(res[0].Error, ref Errors, Options.LocaleID);
					}
					else
					{
						// Only successfully added items join the subscription and are undone if a
						// later item throws.
						valid.Add(u);
						if (WaitAfterAddItems > 0) Thread.Sleep(WaitAfterAddItems);
						if (ReturnValuesOnReply)
						{
							OPCItemState[] sts;
							grp.OpcGrp.Read(ReadFromDevice ? OPCDATASOURCE.OPC_DS_DEVICE : OPCDATASOURCE.OPC_DS_CACHE,
								new int[] { res[0].HandleServer }, out sts);
							Fill(siv.ItemValue, Options, it.ItemPath, it.ItemName, sts[0], ref Errors);
						}
					}
					RItemList.Items[i] = siv;
				}

				SubsItemListArr arr = new SubsItemListArr();
				arr.ClientRequestHandle = Options.ClientRequestHandle;
				// A handle is issued only after every item was processed without an exception.
				arr.SubscriptionHandle = "Sub" + Interlocked.Increment(ref subHandleCtr).ToString();
				arr.ClientPingRate = SubscriptionPingRate;
				// PingCheck decrements this once a second and cancels below zero: a 10000 ms ping
				// rate gives 10, while 500 ms gives 0, raised to the minimum of 2, which expires
				// on the third tick.
				arr.PingCtr = SubscriptionPingRate / 1000;
				if (arr.PingCtr < 2) arr.PingCtr = 2;
				arr.ItemLists = new SubsItemList();
				arr.ItemLists.ItemDef = (UpdItem[])valid.ToArray(typeof(UpdItem));
				ClientLists.Add(arr);
				ServerSubHandle = arr.SubscriptionHandle;
			}
			catch (Exception)
			{
				// Items already added are taken out again and no handle is returned, since
				// ServerSubHandle is still null.
				foreach (UpdItem u in valid) RemoveItem(u);
				Release();
				r.ServerState = serverState.commFault;
				// Every requested item, including ones that succeeded earlier, is reported as
				// E_FAIL.
				for (int i = 0; i < items.Length; i++)
				{
					RItemList.Items[i] = new SubscribeItemValue();
					RItemList.Items[i].ItemValue = new ItemValue();
					RItemList.Items[i].ItemValue.ClientItemHandle = items[i].ClientItemHandle;
					RItemList.Items[i].ItemValue.ResultID = OpcErrorCode.AddErrorID("E_FAIL", ref Errors, Options.LocaleID);
				}
			}
			r.ReplyTime = DateTime.Now;
			return r;
		}

		/// <summary>Takes a subscribed item out of its group (and drops an empty group).</summary>
		private void RemoveItem(UpdItem u)
		{
			SubsOpcGroup grp = u.OwnerGroup;
			SubsGroups.Lock();
			try
			{
				int[] errs;
				// Server errors on removal are ignored so the local bookkeeping below still runs.
				try { grp.OpcGrp.RemoveItems(new int[] { u.OpcItem.HandleServer }, out errs); } catch (Exception) { }
				grp.Items.Remove(u);
				// When the last item leaves, the OPC group is removed and dropped, and a later
				// Subscribe with that rate and deadband creates a new one.
				if (grp.Items.Count == 0)
				{
					grp.DataChangeEnabled = false;
					try { grp.OpcGrp.Remove(true); } catch (Exception) { }
					SubsGroups.Remove(grp);
				}
			}
			finally
			{
				SubsGroups.Unlock();
			}
		}

		// ------------------------------------------------------------------ SubscriptionPolledRefresh

		private static bool AnyChanged(ArrayList lists)
		{
			// True as soon as any item of any listed subscription has its changed flag set.
			foreach (SubsItemListArr arr in lists)
				foreach (UpdItem u in arr.ItemLists.ItemDef)
					if (u.changed) return true;
			return false;
		}

		/// <summary>
		/// Builds a new reply value honouring the request's name, path and time options.
		/// </summary>
		private static ItemValue Copy(ItemValue s, RequestOptions o, ref OPCError[] Errors)
		{
			ItemValue v = new ItemValue();
			v.ClientItemHandle = s.ClientItemHandle;
			if (o.ReturnItemName) v.ItemName = s.ItemName;
			if (o.ReturnItemPath) v.ItemPath = s.ItemPath;
			v.Value = s.Value;
			v.Quality = s.Quality;
			v.ValueTypeQualifier = s.ValueTypeQualifier;
			if (o.ReturnItemTime)
			{
				v.Timestamp = s.Timestamp;
				v.TimestampSpecified = s.TimestampSpecified;
			}
			// The source error is registered again by name in this reply's error list.
			if (s.ResultID != null) v.ResultID = OpcErrorCode.AddErrorID(s.ResultID.Name, ref Errors, o.LocaleID);
			return v;
		}

		public ReplyBase SubscriptionPolledRefresh(RequestOptions Options, string[] ServerSubHandles, DateTime HoldTime,
			bool HoldTimeSpecified, int WaitTime, bool ReturnAllItems, out string[] InvalidServerSubHandles,
			out SubscribePolledRefreshReplyItemList[] RItemList, out OPCError[] Errors, out bool DataBufferOverflow)
		{
			Options = Opt(Options);
			ReplyBase r = NewReply(DateTime.Now, Options.ClientRequestHandle, Options.LocaleID);
			Errors = null;
			DataBufferOverflow = false;
			// A poll counts as activity for the idle disconnect even though it never calls
			// Server().
			lastCall = DateTime.Now;

			ArrayList invalid = new ArrayList();
			ArrayList lists = new ArrayList();
			if (ServerSubHandles != null)
				foreach (string h in ServerSubHandles)
				{
					// Null or unknown handles go to InvalidServerSubHandles; the remaining
					// subscriptions are still served.
					SubsItemListArr arr = h == null ? null : ClientLists.FindHandle(h);
					if (arr == null) invalid.Add(h);
					else lists.Add(arr);
				}

			// Hold the reply until HoldTime, then wait up to WaitTime ms for a change.
			if (HoldTimeSpecified)
			{
				// Capped at 600000 ms, so a far-future HoldTime holds the reply for at most ten
				// minutes.
				double ms = (HoldTime - DateTime.Now).TotalMilliseconds;
				if (ms > 0) Thread.Sleep((int)Math.Min(ms, 600000));
			}
			// WaitTime starts counting after the hold.
			DateTime end = DateTime.Now.AddMilliseconds(WaitTime);
			// Skipped when all items are wanted anyway or no valid subscription was given.
			while (!ReturnAllItems && lists.Count > 0 && !AnyChanged(lists) && DateTime.Now < end)
			{
				double left = (end - DateTime.Now).TotalMilliseconds;
				// Waits at most 100 ms per round and at least 1 ms: a WaitTime of 250 ms ends
				// after waits of 100, 100 and 50 ms unless a change arrives first.
				changeEvent.WaitOne((int)Math.Max(1, Math.Min(left, 100)), false);
			}

			ArrayList replies = new ArrayList();
			foreach (SubsItemListArr arr in lists)
			{
				SubscribePolledRefreshReplyItemList rl = new SubscribePolledRefreshReplyItemList();
				rl.SubscriptionHandle = arr.SubscriptionHandle;
				ArrayList vals = new ArrayList();
				foreach (UpdItem u in arr.ItemLists.ItemDef)
				{
					// Each item is locked while its buffer is drained and its changed flag read
					// and cleared.
					lock (u)
					{
						if (u.EnableBuffering && u.BufferValues != null)
						{
							// An overflow in any buffered item sets the flag for the whole reply.
							if (u.BufferValues.Overflow) DataBufferOverflow = true;
							// Buffered values come first, then the item's current value.
							ItemValue bv;
							while ((bv = u.BufferValues.read()) != null) vals.Add(Copy(bv, Options, ref Errors));
						}
						if (u.changed || ReturnAllItems)
						{
							vals.Add(Copy(u.Value, Options, ref Errors));
							// Cleared so that the next poll reports only newer changes.
							u.changed = false;
						}
					}
				}
				rl.Items = (ItemValue[])vals.ToArray(typeof(ItemValue));
				// A subscription with no changed item gets no reply list: the clients take the
				// first list they get as holding items (over SOAP an empty list arrives as null).
				if (vals.Count > 0 || ReturnAllItems) replies.Add(rl);
			}
			// Replies follow the order of the valid handles in the request.
			RItemList = (SubscribePolledRefreshReplyItemList[])replies.ToArray(typeof(SubscribePolledRefreshReplyItemList));
			InvalidServerSubHandles = (string[])invalid.ToArray(typeof(string));
			r.ReplyTime = DateTime.Now;
			return r;
		}

		// ------------------------------------------------------------------ SubscriptionCancel

		public void SubscriptionCancel(string ServerSubHandle, ref string ClientRequestHandle)
		{
			// An unknown or null handle is ignored.
			SubsItemListArr arr = ServerSubHandle == null ? null : ClientLists.FindHandle(ServerSubHandle);
			if (arr == null) return;
			// Dropped from the list first, so polls no longer find the handle while its items are
			// being removed.
			ClientLists.Remove(arr);
			foreach (UpdItem u in arr.ItemLists.ItemDef) RemoveItem(u);
		}

		/// <summary>
		/// Every second: counts down the ping counter of each subscription and cancels those that
		/// were not polled in time; releases the OPC DA server after the idle time.
		/// </summary>
		private void PingCheck(object state)
		{
			ArrayList expired = new ArrayList();
			// Expired subscriptions are collected under the lock and cancelled after it is
			// released, since cancelling removes entries from ClientLists.
			ClientLists.Lock();
			try
			{
				foreach (SubsItemListArr arr in ClientLists)
					if (--arr.PingCtr < 0) expired.Add(arr);
			}
			finally
			{
				ClientLists.UnLock();
			}
			foreach (SubsItemListArr arr in expired)
			{
				string crh = arr.ClientRequestHandle;
				SubscriptionCancel(arr.SubscriptionHandle, ref crh);
			}
			// Releases only with no subscriptions left and no call for DisconnectIdleTime seconds;
			// with 60, a last call at t is followed by a release at the first tick after t + 60 s.
			// Zero or less disables this.
			if (DisconnectIdleTime > 0 && ClientLists.Count == 0 && Srv != null
				&& lastCall.AddSeconds(DisconnectIdleTime) < DateTime.Now)
				Release();
		}

		// ------------------------------------------------------------------ Browse

		public ReplyBase Browse(XmlQualifiedName[] PropertyNames, string LocaleID, string ClientRequestHandle,
			string ItemPath, string ItemName, ref string ContinuationPoint, int MaxElementsReturned,
			browseFilter BrowseFilter, string ElementNameFilter, string VendorFilter, bool ReturnAllProperties,
			bool ReturnPropertyValues, bool ReturnErrorText, out BrowseElement[] Elements, out OPCError[] Errors,
			out bool MoreElements)
		{
			ReplyBase r = NewReply(DateTime.Now, ClientRequestHandle, LocaleID);
			Errors = null;
			Elements = new BrowseElement[0];
			MoreElements = false;
			// A non-empty ItemName is browsed as the branch; otherwise ItemPath is.
			string branch = (ItemName != null && ItemName != "") ? ItemName : ItemPath;
			try
			{
				OpcServer s = Server();
				OPCBrowseElement[] found;
				s.Browse(branch, out found);
				// An empty result for a named branch is checked further, since an item also has no
				// children.
				if (found.Length == 0 && branch != null && branch != "")
					AddBrowseError(branch, s, ref Errors, LocaleID);
				Regex filter = null;
				// Wildcards are anchored and case-insensitive: "*" matches any run and "?" one
				// character, so "Temp*" becomes "^Temp.*$" and matches "Temperature".
				if (ElementNameFilter != null && ElementNameFilter != "" && ElementNameFilter != "*")
					filter = new Regex("^" + Regex.Escape(ElementNameFilter).Replace("\\*", ".*").Replace("\\?", ".") + "$",
						RegexOptions.IgnoreCase);
				ArrayList list = new ArrayList();
				foreach (OPCBrowseElement e in found)
				{
					// The branch filter keeps elements with children; the item filter keeps items.
					if (BrowseFilter == browseFilter.branch && !e.HasChildren) continue;
					if (BrowseFilter == browseFilter.item && !e.IsItem) continue;
					if (filter != null && !filter.IsMatch(e.Name)) continue;
					list.Add(e);
				}
				// The continuation point is a decimal index into the filtered list.
				int start = 0;
				if (ContinuationPoint != null && ContinuationPoint != "")
				{
					// An unparsable point starts at the end of the list, so no elements come back
					// and the error is added.
					try { start = int.Parse(ContinuationPoint); }
					catch (Exception) { start = list.Count; OpcErrorCode.AddErrorID("E_INVALIDCONTINUATIONPOINT", ref Errors, LocaleID); }
				}
				// Paging example: 25 elements, MaxElementsReturned 10 and no point give 0..9 with
				// point "10", then 10..19 with "20", then 20..24 with the point cleared.
				int count = list.Count - start;
				if (count < 0) count = 0;
				if (MaxElementsReturned > 0 && count > MaxElementsReturned) count = MaxElementsReturned;
				Elements = new BrowseElement[count];
				for (int i = 0; i < count; i++)
				{
					OPCBrowseElement e = (OPCBrowseElement)list[start + i];
					BrowseElement be = new BrowseElement();
					be.Name = e.Name;
					be.ItemName = e.ItemID;
					// Items get no ItemPath; branches use their ID as the path for browsing
					// further.
					be.ItemPath = e.IsItem ? null : e.ItemID;
					be.IsItem = e.IsItem;
					be.HasChildren = e.HasChildren;
					// Properties are fetched only for items, and only when all or specific
					// properties were requested.
					if (e.IsItem && (ReturnAllProperties || (PropertyNames != null && PropertyNames.Length > 0)))
					{
						ItemIdentifier ii = new ItemIdentifier();
						ii.ItemName = e.ItemID;
						RequestOptions o = new RequestOptions();
						o.LocaleID = LocaleID;
						PropertyReplyList[] pl;
						new PropertiesHandler().CallHandler(s, o, new ItemIdentifier[] { ii }, PropertyNames, null,
							ReturnAllProperties, ReturnPropertyValues, out pl, ref Errors);
						be.Properties = pl[0].Properties;
					}
					Elements[i] = be;
				}
				if (start + count < list.Count)
				{
					MoreElements = true;
					ContinuationPoint = (start + count).ToString();
				}
				else
				{
					ContinuationPoint = null;
				}
			}
			catch (Exception)
			{
				Release();
				r.ServerState = serverState.commFault;
				// On failure Elements stays empty and the error list carries E_FAIL.
				OpcErrorCode.AddErrorID("E_FAIL", ref Errors, LocaleID);
			}
			r.ReplyTime = DateTime.Now;
			return r;
		}

		/// <summary>A branch that has no children: an item name gives no error, anything else is unknown.</summary>
		private static void AddBrowseError(string branch, OpcServer s, ref OPCError[] Errors, string LocaleID)
		{
			OPCItemProperty[] p;
			// An item name has available properties, so only a failed query marks the name as
			// unknown.
			if (s.QueryAvailableProperties(branch, out p) != ResultCode.S_OK)
				OpcErrorCode.AddErrorID("E_UNKNOWNITEMNAME", ref Errors, LocaleID);
		}

		// ------------------------------------------------------------------ GetProperties

		public ReplyBase GetProperties(ItemIdentifier[] ItemIDs, XmlQualifiedName[] PropertyNames, string LocaleID,
			string ClientRequestHandle, string ItemPath, bool ReturnAllProperties, bool ReturnPropertyValues,
			bool ReturnErrorText, out PropertyReplyList[] PropertyLists, out OPCError[] Errors)
		{
			ReplyBase r = NewReply(DateTime.Now, ClientRequestHandle, LocaleID);
			Errors = null;
			RequestOptions o = new RequestOptions();
			o.LocaleID = LocaleID;
			o.ClientRequestHandle = ClientRequestHandle;
			o.ReturnErrorText = ReturnErrorText;
			// A null list is treated as empty, so the failure path below can size its reply from
			// it.
			if (ItemIDs == null) ItemIDs = new ItemIdentifier[0];
			try
			{
				OpcServer s = Server();
				new PropertiesHandler().CallHandler(s, o, ItemIDs, PropertyNames, ItemPath, ReturnAllProperties,
					ReturnPropertyValues, out PropertyLists, ref Errors);
			}
			catch (Exception)
			{
				Release();
				r.ServerState = serverState.commFault;
				// On failure each requested item gets a reply list with its name and path echoed
				// and E_FAIL.
				PropertyLists = new PropertyReplyList[ItemIDs.Length];
				for (int i = 0; i < ItemIDs.Length; i++)
				{
					PropertyLists[i] = new PropertyReplyList();
					PropertyLists[i].ItemName = ItemIDs[i].ItemName;
					PropertyLists[i].ItemPath = ItemIDs[i].ItemPath;
					PropertyLists[i].ResultID = OpcErrorCode.AddErrorID("E_FAIL", ref Errors, LocaleID);
				}
			}
			r.ReplyTime = DateTime.Now;
			return r;
		}

		public void Dispose()
		{
			// The timer is stopped before the connection is dropped, so no further tick can start
			// an idle release or cancel subscriptions.
			if (pingTimer != null) pingTimer.Dispose();
			pingTimer = null;
			Release();
		}
	}
}
