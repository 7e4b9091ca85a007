using System;
using System.Collections;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Xml;
using xmldanet;
using xmldanet.xmlda;

namespace OpcDXClient
{
	/// <summary>Runs RefreshReply on the GUI thread.</summary>
	public delegate void dlgRefreshReply(IAsyncResult ar);

	/// <summary>Runs ForcePoll on the GUI thread.</summary>
	public delegate void dlgForcePoll();

	/// <summary>One subscription as the Subscribe page defined it.</summary>
	public class SubscriptionDef
	{
		public SubscribeRequestItemList sList;
		/// <summary>Ping rate in ms, as text.</summary>
		public string PingRate;
		public string SamplingRate;
		public string DeadBand;
		public bool Buffering;
		public bool ValuesOnReturn;
		public string SubscriptionHandle;
		public XmlServer Srv;
		public string ClientReqHandle;
	}

	/// <summary>The active subscriptions.</summary>
	public class SubscriptionDefList : ArrayList
	{
		/// <summary>The subscription with that server handle, or null.</summary>
		public SubscriptionDef Find(string handle)
		{
			foreach (SubscriptionDef sd in this)
				if (sd.SubscriptionHandle == handle) return sd;
			return null;
		}
	}

	/// <summary>The icons of the browse tree and item list: 0 branch, 1 item.</summary>
	public class Images
	{
		public static readonly Images Instance = new Images();
		public readonly ImageList ImageList = new ImageList();

		private Images()
		{
			Bitmap branch = new Bitmap(16, 16);
			using (Graphics g = Graphics.FromImage(branch))
			{
				g.FillRectangle(Brushes.Goldenrod, 1, 4, 14, 10);
				g.FillRectangle(Brushes.Goldenrod, 1, 2, 6, 3);
			}
			Bitmap item = new Bitmap(16, 16);
			using (Graphics g = Graphics.FromImage(item))
				g.FillEllipse(Brushes.SteelBlue, 3, 3, 10, 10);
			ImageList.Images.Add(branch);
			ImageList.Images.Add(item);
		}
	}

	/// <summary>Windows call security for the OPC DA (DCOM) callbacks of in-process URLs.</summary>
	public class WinApi
	{
		[DllImport("ole32.dll")]
		private static extern int CoInitializeSecurity(IntPtr pSecDesc, int cAuthSvc, IntPtr asAuthSvc, IntPtr pReserved1,
			uint dwAuthnLevel, uint dwImpLevel, IntPtr pAuthList, uint dwCapabilities, IntPtr pReserved3);

		/// <summary>
		/// Lets OPC DA servers call back without authentication (authentication level none,
		/// impersonation level identify). Only on Windows: there is no DCOM elsewhere.
		/// </summary>
		public static void InitializeCallbackSecurity()
		{
			if (Environment.OSVersion.Platform == PlatformID.Win32NT)
				CoInitializeSecurity(IntPtr.Zero, -1, IntPtr.Zero, IntPtr.Zero, 1, 2, IntPtr.Zero, 0, IntPtr.Zero);
		}
	}

	/// <summary>The item properties that XML-DA defines, by name.</summary>
	public class PropertyNames
	{
		public static readonly string[] PropertyIds =
		{
			"dataType", "value", "quality", "timestamp", "accessRights", "scanRate", "euType", "euInfo",
			"engineeringUnits", "description", "highEU", "lowEU", "highIR", "lowIR", "closeLabel", "openLabel",
			"timeZone", "defaultDisplay", "foregroundColor", "backgroundColor", "blink", "bmpFile", "soundFile",
			"htmlFile", "aviFile"
		};

		public const string XmlDaNamespace = "http://opcfoundation.org/webservices/XMLDA/1.0/";

		/// <summary>The qualified name of a property, in the XML-DA namespace.</summary>
		public static XmlQualifiedName getQName(string name)
		{
			return new XmlQualifiedName(name, XmlDaNamespace);
		}
	}

	/// <summary>Fills the GetProperties list with the properties of a reply.</summary>
	public class PropertyData
	{
		/// <summary>Properties that a Browse returned with its elements.</summary>
		public static void ListProperties(ref ListView lv, BrowseElement[] elements)
		{
			if (elements == null) return;
			foreach (BrowseElement be in elements)
				if (be != null && be.Properties != null)
					List(lv, be.ItemPath, be.ItemName, null, be.Properties);
		}

		/// <summary>Properties that GetProperties returned.</summary>
		public static void ListProperties(ref ListView lv, PropertyReplyList[] lists)
		{
			if (lists == null) return;
			foreach (PropertyReplyList pl in lists)
				if (pl != null)
					List(lv, pl.ItemPath, pl.ItemName, pl.ResultID, pl.Properties);
		}

		// One row per property; only an item's first row names the item, so that the next
		// GetProperties asks for each item once.
		private static void List(ListView lv, string path, string name, XmlQualifiedName result, ItemProperty[] props)
		{
			ListViewItem row = lv.Items.Add(path == null ? "" : path);
			row.SubItems.Add(name == null ? "" : name);
			if (props == null || props.Length == 0)
			{
				row.SubItems.Add("");
				row.SubItems.Add(result == null ? "" : result.Name);
				return;
			}
			bool first = true;
			foreach (ItemProperty p in props)
			{
				if (!first)
				{
					row = lv.Items.Add("");
					row.SubItems.Add("");
				}
				first = false;
				row.Tag = p.Value;
				row.SubItems.Add(p.Name == null ? "" : p.Name.Name);
				if (p.ResultID != null) row.SubItems.Add(p.ResultID.Name);
				else row.SubItems.Add(p.Value == null ? "" : p.Value.ToString());
				row.SubItems.Add(p.Description == null ? "" : p.Description);
			}
		}
	}
}

namespace OPCDX
{
	using System.Xml;

	/// <summary>XML schema type names of .NET value types, for ItemValue.ValueTypeQualifier.</summary>
	public class Type
	{
		private const string Xsd = "http://www.w3.org/2001/XMLSchema";
		private const string XmlDa = OpcDXClient.PropertyNames.XmlDaNamespace;

		public static XmlQualifiedName GetQName(System.Type t)
		{
			if (t.IsArray) return new XmlQualifiedName("ArrayOf" + Name(t.GetElementType(), true), XmlDa);
			return new XmlQualifiedName(Name(t, false), Xsd);
		}

		private static string Name(System.Type t, bool inArray)
		{
			string n;
			switch (System.Type.GetTypeCode(t))
			{
				case System.TypeCode.Boolean: n = "boolean"; break;
				case System.TypeCode.SByte: n = "byte"; break;
				case System.TypeCode.Byte: n = "unsignedByte"; break;
				case System.TypeCode.Int16: n = "short"; break;
				case System.TypeCode.UInt16: n = "unsignedShort"; break;
				case System.TypeCode.Int32: n = "int"; break;
				case System.TypeCode.UInt32: n = "unsignedInt"; break;
				case System.TypeCode.Int64: n = "long"; break;
				case System.TypeCode.UInt64: n = "unsignedLong"; break;
				case System.TypeCode.Single: n = "float"; break;
				case System.TypeCode.Double: n = "double"; break;
				case System.TypeCode.Decimal: n = "decimal"; break;
				case System.TypeCode.DateTime: n = "dateTime"; break;
				case System.TypeCode.String: n = "string"; break;
				default: n = "anyType"; break;
			}
			// element names of the XML-DA array types begin with a capital letter (ArrayOfInt)
			return inArray ? char.ToUpper(n[0]) + n.Substring(1) : n;
		}
	}
}
