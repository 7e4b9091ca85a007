// Stand-in for clsOPCProvider of the OPC DA server toolkit BF315OPCProvider: the item table of the
// OPC DA server. The server adds items (name, handle, access rights, device); an OPC client (the
// OPCDA.NET stand-in, over .NET Remoting through clsOPCConnection) browses, reads and writes them,
// and each read or write goes to the item's device with the item's handle.
// The table is static, so every provider instance in the process (the one the server fills and
// the one the Remoting singleton hands out) reaches the same items.
using System;
using System.Collections.Generic;

namespace BF315OPCProvider
{
    /// <summary>What a client sees of an item when browsing.</summary>
    [Serializable]
    public class clsOPCItemInfo
    {
        public string Name;
        /// <summary>1 = readable, 2 = writeable, 3 = readable and writeable.</summary>
        public short AccessRights;
        /// <summary>Full .NET type name of the value the device returns now ("System.Single",
        /// "System.String", "System.Double[]" ...); "System.Object" when the read gave nothing.</summary>
        public string DataType;
    }

    /// <summary>Result of a read.</summary>
    [Serializable]
    public class clsOPCItemValue
    {
        public object Value;
        /// <summary>OPC quality: 192 good, 0 bad.</summary>
        public short Quality;
        /// <summary>Time the value last changed (local time).</summary>
        public DateTime Timestamp;
        /// <summary>clsOPCProvider.S_OK or an error code.</summary>
        public int Result;
    }

    public class clsOPCProvider : MarshalByRefObject
    {
        public const int S_OK = 0;
        public const int E_FAIL = unchecked((int)0x80004005);
        public const int OPC_E_BADRIGHTS = unchecked((int)0xC0040006);
        public const int OPC_E_UNKNOWNITEMID = unchecked((int)0xC0040007);

        public const short OPC_READABLE = 1;
        public const short OPC_WRITEABLE = 2;

        private class Item
        {
            public string Name;
            public long Handle;
            public short Access;
            public OPCDeviceInterface Device;
            public object LastValue;
            public DateTime Timestamp = DateTime.Now;
        }

        private static readonly object TableLock = new object();
        private static readonly Dictionary<string, Item> Items = new Dictionary<string, Item>(StringComparer.OrdinalIgnoreCase);
        private static readonly List<string> Order = new List<string>();
        private static bool mCfgChanged;
        private static bool mDLogChanged;

        public override object InitializeLifetimeService() { return null; }

        // ---- server side: registration ----

        public void AddItem(string Name, long Handle, int Access, OPCDeviceInterface Device) { Add(Name, Handle, Access, Device); }

        public void AddCfgItem(string Name, long Handle, int Access, OPCDeviceInterface Device) { Add(Name, Handle, Access, Device); }

        public void AddDataArry(string Name, long Handle, int Access, OPCDeviceInterface Device) { Add(Name, Handle, Access, Device); }

        public void RemoveItem(string Name) { Remove(Name); }

        public void RemoveCfgItem(string Name) { Remove(Name); }

        /// <summary>Set by the server when configuration items changed; a client may read and clear it.</summary>
        public bool CfgChanged
        {
            get { return mCfgChanged; }
            set { mCfgChanged = value; }
        }

        /// <summary>Set by the server when the data log window or interval changed.</summary>
        public bool DLogChanged
        {
            get { return mDLogChanged; }
            set { mDLogChanged = value; }
        }

        private static void Add(string name, long handle, int access, OPCDeviceInterface device)
        {
            if (string.IsNullOrEmpty(name)) return;
            lock (TableLock)
            {
                if (!Items.ContainsKey(name)) Order.Add(name);
                Items[name] = new Item { Name = name, Handle = handle, Access = (short)access, Device = device };
            }
        }

        private static void Remove(string name)
        {
            if (name == null) return;
            lock (TableLock)
            {
                if (Items.Remove(name)) Order.RemoveAll(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase));
            }
        }

        private static Item Find(string name)
        {
            Item it;
            lock (TableLock) { return name != null && Items.TryGetValue(name, out it) ? it : null; }
        }

        // ---- client side: browse, read, write ----

        public int ItemCount
        {
            get { lock (TableLock) { return Order.Count; } }
        }

        public bool ItemExists(string Name) { return Find(Name) != null; }

        /// <summary>Names of all items in the order they were added; with a prefix, only the names that start with it.</summary>
        public string[] GetItemNames(string Prefix)
        {
            lock (TableLock)
            {
                if (string.IsNullOrEmpty(Prefix)) return Order.ToArray();
                return Order.FindAll(n => n.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase)).ToArray();
            }
        }

        /// <summary>An item's access rights and the type of the value it holds now (the
        /// device is read once for it); null for an unknown name.</summary>
        public clsOPCItemInfo GetItemInfo(string Name)
        {
            Item it = Find(Name);
            if (it == null) return null;
            object v = null;
            try { v = it.Device != null ? ToVariant(it.Device.ReadValue(it.Handle)) : null; } catch (Exception) { v = null; }
            return new clsOPCItemInfo { Name = it.Name, AccessRights = it.Access, DataType = v == null ? "System.Object" : v.GetType().FullName };
        }

        /// <summary>Reads one item from its device: value, quality and the time it last changed.</summary>
        public clsOPCItemValue ReadItem(string Name)
        {
            var r = new clsOPCItemValue { Timestamp = DateTime.Now, Quality = OPCDeviceInterface.QUALITY_BAD };
            Item it = Find(Name);
            if (it == null) { r.Result = OPC_E_UNKNOWNITEMID; return r; }
            if ((it.Access & OPC_READABLE) == 0) { r.Result = OPC_E_BADRIGHTS; return r; }
            try
            {
                r.Value = ToVariant(it.Device.ReadValue(it.Handle));
                r.Quality = it.Device.GetQuality(it.Handle);
                lock (it)
                {
                    if (!SameValue(it.LastValue, r.Value)) { it.LastValue = r.Value; it.Timestamp = DateTime.Now; }
                    r.Timestamp = it.Timestamp;
                }
                r.Result = S_OK;
            }
            catch (Exception)
            {
                r.Value = null;
                r.Result = E_FAIL;
            }
            return r;
        }

        /// <summary>Hands the value to the item's device. S_OK once the device took the call (the
        /// device's own Boolean answer is not an error code: the server answers False after most
        /// writes it carried out); OPC_E_UNKNOWNITEMID, OPC_E_BADRIGHTS for a read-only item,
        /// E_FAIL when the device threw.</summary>
        public int WriteItem(string Name, object Value)
        {
            Item it = Find(Name);
            if (it == null) return OPC_E_UNKNOWNITEMID;
            if ((it.Access & OPC_WRITEABLE) == 0) return OPC_E_BADRIGHTS;
            try
            {
                it.Device.WriteValue(it.Handle, Value);
                return S_OK;
            }
            catch (Exception)
            {
                return E_FAIL;
            }
        }

        /// <summary>What an OPC DA server hands a client is a VARIANT: an enum goes as its number.</summary>
        private static object ToVariant(object v)
        {
            return v is Enum ? Convert.ChangeType(v, Enum.GetUnderlyingType(v.GetType())) : v;
        }

        private static bool SameValue(object a, object b)
        {
            if (a == null || b == null) return a == null && b == null;
            Array x = a as Array, y = b as Array;
            if (x != null || y != null)
            {
                if (x == null || y == null || x.Length != y.Length || x.Rank != y.Rank) return false;
                var ex = x.GetEnumerator(); var ey = y.GetEnumerator();
                while (ex.MoveNext() && ey.MoveNext()) if (!Equals(ex.Current, ey.Current)) return false;
                return true;
            }
            return a.Equals(b);
        }
    }
}
