using System;
using System.Collections;
using System.Threading;
using System.Windows.Forms;

namespace xmldanet
{
	/// <summary>
	/// Binds OPC items of an XML-DA server to control properties (or delegates): the subscribed
	/// values are pushed into the bound objects on the owner form's GUI thread.
	/// </summary>
	public class DataBind : IDisposable
	{
		private XmlServer parent;
		private Subscriptions subscriptions = new Subscriptions();
		private XmlDaDataBind binding;

		public DataBind(XmlServer server, int updateRate)
		{
			parent = server;
			binding = new XmlDaDataBind(this, null, updateRate);
		}

		public XmlServer Parent
		{
			get { return parent; }
		}

		/// <summary>The user subscriptions (DataBindSubscription) of this binding.</summary>
		public Subscriptions Subscriptions
		{
			get { return subscriptions; }
			set { subscriptions = value; }
		}

		public Form OwnerForm
		{
			get { return parent.OwnerForm; }
		}

		/// <summary>
		/// Adds a binding and renews the server subscription.
		/// </summary>
		public void Add(DataBindSubscription subscr)
		{
			if (subscriptions == null) subscriptions = new Subscriptions();
			subscriptions.Add(subscr);
			binding.Subscribe(subscr);
			binding.UpdateServerSubscription();
		}

		/// <summary>
		/// Re-posts the call on the owner form's GUI thread; false when the caller is already on
		/// it (or there is no owner form).
		/// </summary>
		internal bool OwnerFormBeginInvoke(Delegate method, xmldanet.xmlda.ItemValue[] values)
		{
			Form f = OwnerForm;
			if (f == null || !f.InvokeRequired) return false;
			f.BeginInvoke(method, new object[] { values });
			return true;
		}

		public void Dispose()
		{
			if (subscriptions != null && subscriptions.Count > 0) binding.Stop();
			binding.Dispose();
		}
	}

	/// <summary>
	/// One bound item: the item ID, the object it is shown in and how.
	/// </summary>
	public class DataBindSubscription
	{
		public string ItemID;
		public object Object;
		public string PropertyName;
		public int ElementIndex;
		public DataBindFormat Format;

		public DataBindSubscription()
		{
		}

		public DataBindSubscription(string itemID, object obj, string propertyName)
		{
			ItemID = itemID;
			Object = obj;
			PropertyName = propertyName;
		}
	}

	/// <summary>
	/// Display format of a binding: the value is shown as (value + add) * multiply with the
	/// format string.
	/// </summary>
	public class DataBindFormat
	{
		public string format = "";
		public double add = 0;
		public double multiply = 1;
		public bool showNoValueOnBadQuality;
		public bool showNonGoodQuality;
	}

	/// <summary>
	/// What a DataBindEventHandler receives.
	/// </summary>
	public class DataBindInfo
	{
		public DataBindSubscription Item;
		public object Value;
		public DateTime Timestamp;
		public xmldanet.xmlda.OPCQuality Quality;
		public xmldanet.xmlda.OPCError Error;
	}

	public delegate void DataBindEventHandler(object sender, DataBindInfo info);

	public delegate void DataBindCallbackErrorEventHandler(object sender, DataBindInfo info, Exception ex);

	/// <summary>
	/// The cached state of one bound item.
	/// </summary>
	internal class Subscription
	{
		private object sync = new object();

		internal DataBindSubscription UserSubscription;
		internal object Value;
		internal System.Xml.XmlQualifiedName Error;
		internal xmldanet.xmlda.OPCQuality Quality;
		internal DateTime Timestamp;

		internal Subscription(XmlDaDataBind binding)
		{
		}

		internal void Lock()
		{
			Monitor.Enter(sync);
		}

		internal void Unlock()
		{
			Monitor.Exit(sync);
		}
	}

	/// <summary>
	/// A list of DataBindSubscription (DataBind) or Subscription (XmlDaDataBind) entries; the
	/// position of an entry is its client handle.
	/// </summary>
	public class Subscriptions : CollectionBase
	{
		private object sync = new object();

		internal void Add(object item)
		{
			List.Add(item);
		}

		internal void Lock()
		{
			Monitor.Enter(sync);
		}

		internal void Unlock()
		{
			Monitor.Exit(sync);
		}

		internal Subscription FindHandle(int handle)
		{
			if (handle < 0 || handle >= List.Count) return null;
			return List[handle] as Subscription;
		}

		internal Subscription FindID(string bindID)
		{
			foreach (object o in List)
			{
				Subscription s = o as Subscription;
				if (s != null && s.UserSubscription != null && s.UserSubscription.ItemID == bindID) return s;
			}
			return null;
		}

		/// <summary>
		/// True when every binding has a string as its container (page bindings without a control).
		/// </summary>
		internal bool hasOnlyASPsubscriptions()
		{
			if (List.Count == 0) return false;
			foreach (object o in List)
			{
				Subscription s = o as Subscription;
				if (s == null || !(s.UserSubscription.Object is string)) return false;
			}
			return true;
		}
	}
}
