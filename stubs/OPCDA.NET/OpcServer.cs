// Stand-in for the OPCDA.NET OPC DA client library. The original talks COM/DCOM to an OPC DA
// server; there is no COM here, so OpcServer reaches the OPC DA server stand-in BF315OPCProvider
// (clsOPCConnection served over .NET Remoting TCP) and reads, writes and browses the items the
// unit's server registered there. Only the members the XML-DA gateway (opcxml) calls are here.
// The provider's Remoting channel is on TCP port 4788, or on the port the environment variable
// OPCDA_PORT names (the tests serve it on a free port). The ProgID given to Connect is the Remoting
// URI of the provider ("BF315OPCProvider").
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Tcp;
using BF315OPCProvider;

namespace OPCDA.NET
{
	public class ResultCode
	{
		public const int S_OK = 0;
		public const int S_FALSE = 1;
		public const int E_FAIL = unchecked((int)0x80004005);
		public const int OPC_E_INVALIDHANDLE = unchecked((int)0xC0040001);
		public const int OPC_E_UNKNOWNITEMID = unchecked((int)0xC0040007);
		public const int OPC_E_INVALID_PID = unchecked((int)0xC0040203);
	}

	public enum OPCDATASOURCE
	{
		OPC_DS_CACHE = 1,
		OPC_DS_DEVICE = 2
	}

	public enum OPCSERVERSTATE
	{
		OPC_STATUS_RUNNING = 1,
		OPC_STATUS_FAILED = 2,
		OPC_STATUS_NOCONFIG = 3,
		OPC_STATUS_SUSPENDED = 4,
		OPC_STATUS_TEST = 5,
		OPC_STATUS_COMM_FAULT = 6
	}

	public class SERVERSTATUS
	{
		public OPCSERVERSTATE eServerState;
	}

	/// <summary>One element of a browse: a branch (part of an item name up to a '.') or an item.</summary>
	public class OPCBrowseElement
	{
		public string Name;
		public string ItemID;
		public bool IsItem;
		public bool HasChildren;
	}

	public class OPCItemDef
	{
		public string ItemID;
		public bool Active = true;
		public int HandleClient;

		public OPCItemDef(string id, bool active, int hClient)
		{
			ItemID = id;
			Active = active;
			HandleClient = hClient;
		}
	}

	public class OPCItemResult
	{
		public int Error;
		public int HandleServer;
	}

	public class OPCItemState
	{
		public int HandleClient;
		public int Error;
		public object DataValue;
		/// <summary>FILETIME (DateTime.ToFileTime) of the value.</summary>
		public long TimeStamp;
		public short Quality;
	}

	public class OPCItemProperty
	{
		public int PropertyID;
	}

	public class ItemPropertyData
	{
		public int PropertyID;
		public object Data;
		public int Error;
	}

	public class DataChangeEventArgs : EventArgs
	{
		public OPCItemState[] sts;
	}

	public delegate void DataChangeEventHandler(object sender, DataChangeEventArgs e);

	/// <summary>
	/// Connection to one OPC DA server (the provider stand-in).
	/// </summary>
	public class OpcServer
	{
		private static bool channelRegistered = false;
		private clsOPCProvider provider = null;
		private ArrayList groups = new ArrayList();

		internal clsOPCProvider Provider
		{
			get
			{
				if (provider == null) throw new InvalidOperationException("OPC server not connected");
				return provider;
			}
		}

		/// <summary>
		/// Connects to the server ProgID on host (Remoting URI ProgID on the provider's TCP port).
		/// </summary>
		public int Connect(string host, string progId)
		{
			string port = Environment.GetEnvironmentVariable("OPCDA_PORT");
			if (string.IsNullOrEmpty(port)) port = "4788";
			lock (typeof(OpcServer))
			{
				if (!channelRegistered)
				{
					IDictionary props = new Hashtable();
					props["name"] = "OPCDA.NET client";
					ChannelServices.RegisterChannel(new TcpClientChannel(props, null), false);
					channelRegistered = true;
				}
			}
			clsOPCConnection conn = (clsOPCConnection)Activator.GetObject(typeof(clsOPCConnection),
				"tcp://" + host + ":" + port + "/" + progId);
			clsOPCProvider p = conn.Provider;
			if (p == null) return ResultCode.E_FAIL;
			int n = p.ItemCount;	// reaches the server now, so a missing server fails here
			provider = p;
			return ResultCode.S_OK;
		}

		public void Disconnect()
		{
			foreach (OpcGroup g in (ArrayList)groups.Clone()) g.Remove(true);
			provider = null;
		}

		public int GetStatus(out SERVERSTATUS status)
		{
			status = new SERVERSTATUS();
			try
			{
				int n = Provider.ItemCount;
				status.eServerState = OPCSERVERSTATE.OPC_STATUS_RUNNING;
				return ResultCode.S_OK;
			}
			catch (Exception)
			{
				status.eServerState = OPCSERVERSTATE.OPC_STATUS_COMM_FAULT;
				return ResultCode.E_FAIL;
			}
		}

		/// <summary>
		/// Adds a group that checks its active items every updateRate ms and reports changes
		/// through its DataChanged event.
		/// </summary>
		public int AddGroup(string groupName, bool setActive, int requestedUpdateRate, float deadband, out OpcGroup grp)
		{
			grp = new OpcGroup(this, setActive, requestedUpdateRate);
			lock (groups) groups.Add(grp);
			return ResultCode.S_OK;
		}

		internal void RemoveGroup(OpcGroup grp)
		{
			lock (groups) groups.Remove(grp);
		}

		/// <summary>
		/// Children of a branch (null or "" = root): the item names are split at '.'.
		/// </summary>
		public int Browse(string branch, out OPCBrowseElement[] elements)
		{
			string prefix = (branch == null || branch == "") ? "" : branch + ".";
			List<OPCBrowseElement> list = new List<OPCBrowseElement>();
			Hashtable seen = new Hashtable();
			foreach (string name in Provider.GetItemNames(prefix))
			{
				string rest = name.Substring(prefix.Length);
				int dot = rest.IndexOf('.');
				string part = dot < 0 ? rest : rest.Substring(0, dot);
				string key = part + (dot < 0 ? "" : ".");
				if (seen.ContainsKey(key)) continue;
				seen[key] = true;
				OPCBrowseElement e = new OPCBrowseElement();
				e.Name = part;
				e.ItemID = prefix + part;
				e.IsItem = dot < 0;
				e.HasChildren = dot >= 0;
				list.Add(e);
			}
			elements = list.ToArray();
			if (elements.Length == 0 && prefix != "" && Provider.ItemExists(branch)) return ResultCode.S_FALSE;
			return ResultCode.S_OK;
		}

		/// <summary>
		/// The properties the provider knows of an item: 1 data type, 2 value, 3 quality,
		/// 4 timestamp, 5 access rights.
		/// </summary>
		public int QueryAvailableProperties(string itemID, out OPCItemProperty[] props)
		{
			props = new OPCItemProperty[0];
			if (Provider.GetItemInfo(itemID) == null) return ResultCode.OPC_E_UNKNOWNITEMID;
			props = new OPCItemProperty[5];
			for (int i = 0; i < 5; i++)
			{
				props[i] = new OPCItemProperty();
				props[i].PropertyID = i + 1;
			}
			return ResultCode.S_OK;
		}

		public int GetItemProperties(string itemID, int[] propertyIDs, out ItemPropertyData[] data)
		{
			data = null;
			clsOPCItemInfo info = Provider.GetItemInfo(itemID);
			if (info == null) return ResultCode.OPC_E_UNKNOWNITEMID;
			clsOPCItemValue val = Provider.ReadItem(itemID);
			data = new ItemPropertyData[propertyIDs.Length];
			for (int i = 0; i < propertyIDs.Length; i++)
			{
				data[i] = new ItemPropertyData();
				data[i].PropertyID = propertyIDs[i];
				switch (propertyIDs[i])
				{
					case 1: data[i].Data = VarType(info.DataType); break;
					case 2: data[i].Data = val.Value; data[i].Error = val.Result; break;
					case 3: data[i].Data = val.Quality; break;
					case 4: data[i].Data = val.Timestamp; break;
					case 5: data[i].Data = (int)info.AccessRights; break;
					default: data[i].Error = ResultCode.OPC_E_INVALID_PID; break;
				}
			}
			return ResultCode.S_OK;
		}

		internal clsOPCItemInfo ItemInfo(string itemID)
		{
			return Provider.GetItemInfo(itemID);
		}

		/// <summary>
		/// The VARIANT type code of a CLR type name (arrays: VT_ARRAY | element type).
		/// </summary>
		internal static short VarType(string clrType)
		{
			if (clrType == null) return 0;
			short arr = 0;
			if (clrType.EndsWith("[]"))
			{
				arr = 0x2000;
				clrType = clrType.Substring(0, clrType.Length - 2);
			}
			short vt;
			switch (clrType)
			{
				case "System.Int16": vt = 2; break;
				case "System.Int32": vt = 3; break;
				case "System.Single": vt = 4; break;
				case "System.Double": vt = 5; break;
				case "System.Decimal": vt = 6; break;
				case "System.DateTime": vt = 7; break;
				case "System.String": vt = 8; break;
				case "System.Boolean": vt = 11; break;
				case "System.SByte": vt = 16; break;
				case "System.Byte": vt = 17; break;
				case "System.UInt16": vt = 18; break;
				case "System.UInt32": vt = 19; break;
				case "System.Int64": vt = 20; break;
				case "System.UInt64": vt = 21; break;
				default: vt = 12; break;	// VT_VARIANT
			}
			return (short)(vt | arr);
		}
	}

	/// <summary>
	/// An OPC group: a set of items that is checked every UpdateRate ms while active.
	/// </summary>
	public class OpcGroup
	{
		private class GItem
		{
			internal string ItemID;
			internal int HandleClient;
			internal bool Active;
			internal OPCItemState Last;
		}

		private OpcServer server;
		private Dictionary<int, GItem> items = new Dictionary<int, GItem>();
		private int nextHandle = 1;
		private System.Threading.Timer timer;
		private bool active;
		private int busy = 0;

		public int UpdateRate;

		public event DataChangeEventHandler DataChanged;

		internal OpcGroup(OpcServer srv, bool setActive, int rate)
		{
			server = srv;
			UpdateRate = rate < 50 ? 50 : rate;
			timer = new System.Threading.Timer(new System.Threading.TimerCallback(Check), null,
				System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite);
			Active = setActive;
		}

		public bool Active
		{
			get { return active; }
			set
			{
				active = value;
				if (timer != null) timer.Change(active ? 0 : System.Threading.Timeout.Infinite, active ? UpdateRate : System.Threading.Timeout.Infinite);
			}
		}

		public int AddItems(OPCItemDef[] defs, out OPCItemResult[] results)
		{
			results = new OPCItemResult[defs.Length];
			int ret = ResultCode.S_OK;
			for (int i = 0; i < defs.Length; i++)
			{
				results[i] = new OPCItemResult();
				clsOPCItemInfo info = null;
				try { info = server.ItemInfo(defs[i].ItemID); }
				catch (Exception) { results[i].Error = ResultCode.E_FAIL; ret = ResultCode.S_FALSE; continue; }
				if (info == null)
				{
					results[i].Error = ResultCode.OPC_E_UNKNOWNITEMID;
					ret = ResultCode.S_FALSE;
					continue;
				}
				GItem it = new GItem();
				it.ItemID = info.Name;
				it.HandleClient = defs[i].HandleClient;
				it.Active = defs[i].Active;
				lock (items)
				{
					results[i].HandleServer = nextHandle++;
					items[results[i].HandleServer] = it;
				}
			}
			return ret;
		}

		public int RemoveItems(int[] serverHandles, out int[] errors)
		{
			errors = new int[serverHandles.Length];
			lock (items)
			{
				for (int i = 0; i < serverHandles.Length; i++)
					if (!items.Remove(serverHandles[i])) errors[i] = ResultCode.OPC_E_INVALIDHANDLE;
			}
			return ResultCode.S_OK;
		}

		private OPCItemState ReadOne(GItem it)
		{
			OPCItemState s = new OPCItemState();
			s.HandleClient = it.HandleClient;
			clsOPCItemValue v = server.Provider.ReadItem(it.ItemID);
			s.DataValue = v.Value;
			s.Quality = v.Quality;
			s.TimeStamp = v.Timestamp.ToFileTime();
			s.Error = v.Result;
			return s;
		}

		/// <summary>
		/// Reads items: from the device, or from the group's cache (the last checked value) when
		/// the group has one.
		/// </summary>
		public int Read(OPCDATASOURCE src, int[] serverHandles, out OPCItemState[] states)
		{
			states = new OPCItemState[serverHandles.Length];
			int ret = ResultCode.S_OK;
			for (int i = 0; i < serverHandles.Length; i++)
			{
				GItem it;
				lock (items) items.TryGetValue(serverHandles[i], out it);
				if (it == null)
				{
					states[i] = new OPCItemState();
					states[i].Error = ResultCode.OPC_E_INVALIDHANDLE;
					ret = ResultCode.S_FALSE;
					continue;
				}
				if (src == OPCDATASOURCE.OPC_DS_CACHE && active && it.Last != null)
				{
					states[i] = it.Last;
				}
				else
				{
					states[i] = ReadOne(it);
				}
				if (states[i].Error != ResultCode.S_OK) ret = ResultCode.S_FALSE;
			}
			return ret;
		}

		public int Write(int[] serverHandles, object[] values, out int[] errors)
		{
			errors = new int[serverHandles.Length];
			int ret = ResultCode.S_OK;
			for (int i = 0; i < serverHandles.Length; i++)
			{
				GItem it;
				lock (items) items.TryGetValue(serverHandles[i], out it);
				if (it == null) errors[i] = ResultCode.OPC_E_INVALIDHANDLE;
				else errors[i] = server.Provider.WriteItem(it.ItemID, values[i]);
				if (errors[i] != ResultCode.S_OK) ret = ResultCode.S_FALSE;
			}
			return ret;
		}

		/// <summary>
		/// Timer: reads the active items and raises DataChanged with those whose value, quality or
		/// error changed (all of them on the first pass).
		/// </summary>
		private void Check(object state)
		{
			if (System.Threading.Interlocked.Exchange(ref busy, 1) == 1) return;
			try
			{
				List<GItem> list;
				lock (items) list = new List<GItem>(items.Values);
				List<OPCItemState> changed = new List<OPCItemState>();
				foreach (GItem it in list)
				{
					if (!it.Active) continue;
					OPCItemState s;
					try { s = ReadOne(it); }
					catch (Exception) { s = new OPCItemState(); s.HandleClient = it.HandleClient; s.Error = ResultCode.E_FAIL; s.TimeStamp = DateTime.Now.ToFileTime(); }
					if (it.Last == null || it.Last.Quality != s.Quality || it.Last.Error != s.Error || !SameValue(it.Last.DataValue, s.DataValue))
						changed.Add(s);
					it.Last = s;
				}
				DataChangeEventHandler h = DataChanged;
				if (changed.Count > 0 && h != null && active)
				{
					DataChangeEventArgs e = new DataChangeEventArgs();
					e.sts = changed.ToArray();
					h(this, e);
				}
			}
			catch (Exception)
			{
			}
			finally
			{
				busy = 0;
			}
		}

		private static bool SameValue(object a, object b)
		{
			if (a == null || b == null) return a == null && b == null;
			Array x = a as Array, y = b as Array;
			if (x != null || y != null)
			{
				if (x == null || y == null || x.Length != y.Length) return false;
				IEnumerator ex = x.GetEnumerator(), ey = y.GetEnumerator();
				while (ex.MoveNext() && ey.MoveNext()) if (!Equals(ex.Current, ey.Current)) return false;
				return true;
			}
			return a.Equals(b);
		}

		public void Remove(bool force)
		{
			active = false;
			if (timer != null) timer.Dispose();
			timer = null;
			server.RemoveGroup(this);
		}
	}
}
