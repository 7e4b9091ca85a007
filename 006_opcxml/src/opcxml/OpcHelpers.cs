/*
 * Translates OPC DA codes into the names and structures that XML-DA replies use. Error result
 * codes become qualified error IDs and OPCError entries, VARIANT type codes and .NET value types
 * become XML schema type names, access-rights bits become XML-DA names, and the OPC DA quality
 * word becomes an OPCQuality. Every member is static, and the only shared data are fixed lookup
 * tables. DetectType feeds its type code into CvtDataType, and AddErrorID goes through GetErrorID
 * and GetOPCError so that a reply lists each distinct error once.
 */
using System;
using System.Collections;
using System.Xml;
using xmldanet.xmlda;

namespace opcxml
{
	/// <summary>
	/// XML-DA error IDs (qualified names) of the OPC DA result codes, and the error list of a reply.
	/// </summary>
	internal class OpcErrorCode
	{
		/// <summary>
		/// OXConvert and DetectType also use this namespace for their XML-DA names, such as array
		/// types, access rights and OPCQuality.
		/// </summary>
		internal const string NS = Ns.XMLDA;

		/// <summary>
		/// Each row is { result code as int, error name, English text }. GetErrorID matches on
		/// column 0 and GetText on column 1. The unchecked casts let codes with the top bit set be
		/// stored as negative ints.
		/// </summary>
		private static object[,] Codes =
			{
				{ unchecked((int)0x80004005), "E_FAIL", "Unspecified error." },
				{ unchecked((int)0x8007000E), "E_OUTOFMEMORY", "Not enough memory to complete the request." },
				{ unchecked((int)0x80070057), "E_INVALIDARG", "An argument is not valid." },
				{ unchecked((int)0x80004001), "E_NOTSUPPORTED", "The function is not supported." },
				{ unchecked((int)0x80070005), "E_ACCESS_DENIED", "Access denied." },
				{ unchecked((int)0xC0040001), "E_INVALIDHANDLE", "The handle is not valid." },
				{ unchecked((int)0xC0040004), "E_BADTYPE", "The server cannot convert the data between the requested type and the canonical type." },
				{ unchecked((int)0xC0040006), "E_READONLY", "The item is read only." },
				{ unchecked((int)0xC0040007), "E_UNKNOWNITEMNAME", "The item name is not known to the server." },
				{ unchecked((int)0xC0040008), "E_INVALIDITEMNAME", "The item name does not conform to the server's syntax." },
				{ unchecked((int)0xC0040009), "E_INVALIDFILTER", "The filter string is not valid." },
				{ unchecked((int)0xC004000A), "E_UNKNOWNITEMPATH", "The item path is not known to the server." },
				{ unchecked((int)0xC004000B), "E_RANGE", "The value is out of range." },
				{ unchecked((int)0xC0040203), "E_INVALIDPID", "The property ID is not valid for the item." },
				{ unchecked((int)0xC0040200), "E_WRITEONLY", "The item is write only." },
				{ unchecked((int)0x0004000E), "S_CLAMP", "The value written was accepted but clamped." },
				{ unchecked((int)0x00040404), "S_DATAQUEUEOVERFLOW", "Not every change could be buffered." },
				{ unchecked((int)0xC0040100), "E_NOSUBSCRIPTION", "The subscription handle is not valid." },
				{ unchecked((int)0xC0040101), "E_SERVERSTATE", "The server is not in a state to serve the request." },
				{ unchecked((int)0xC0040102), "E_TIMEDOUT", "The request timed out." },
				{ unchecked((int)0xC0040103), "E_INVALIDCONTINUATIONPOINT", "The continuation point is not valid." },
				{ unchecked((int)0xC0040104), "E_INVALIDHOLDTIME", "The hold time is not valid." },
			};

		/// <summary>
		/// Looks a result code up row by row; e.g. 0x80070057 gives E_INVALIDARG. A code not in the
		/// table still gets an ID, its hex form, so 1 gives "0x00000001".
		/// </summary>
		internal static XmlQualifiedName GetErrorID(int code)
		{
			for (int i = 0; i < Codes.GetLength(0); i++)
				if ((int)Codes[i, 0] == code) return new XmlQualifiedName((string)Codes[i, 1], NS);
			// X8 prints a negative int as its 8-digit two's complement, so each code has exactly
			// one spelling.
			return new XmlQualifiedName("0x" + code.ToString("X8"), NS);
		}

		/// <summary>
		/// Falls back to the name itself, so an error named by a hex code shows that hex code as
		/// its text.
		/// </summary>
		private static string GetText(string name)
		{
			for (int i = 0; i < Codes.GetLength(0); i++)
				if ((string)Codes[i, 1] == name) return (string)Codes[i, 2];
			return name;
		}

		/// <summary>
		/// Builds an error entry whose ID is the name in the XML-DA namespace and whose text comes
		/// from the table.
		/// </summary>
		internal static OPCError GetOPCError(string name, string LocaleID)
		{
			OPCError e = new OPCError();
			e.ID = new XmlQualifiedName(name, NS);
			e.Text = GetText(name);
			return e;
		}

		/// <summary>
		/// Converts the code to its name first, so known and unknown codes both go through the same
		/// duplicate check.
		/// </summary>
		internal static XmlQualifiedName AddErrorID(int code, ref OPCError[] Errors, string LocaleID)
		{
			return AddErrorID(GetErrorID(code).Name, ref Errors, LocaleID);
		}

		/// <summary>
		/// Returns the ID of the error, and adds the error to the reply's list once.
		/// </summary>
		internal static XmlQualifiedName AddErrorID(string name, ref OPCError[] Errors, string LocaleID)
		{
			// XmlQualifiedName's == compares name and namespace, so an existing entry with the
			// same name is found even though it is a different object.
			XmlQualifiedName id = new XmlQualifiedName(name, NS);
			if (Errors != null)
				foreach (OPCError e in Errors)
					if (e != null && e.ID == id) return id;
			// The list grows by one copy for each new error, and a null list becomes a one-element
			// array.
			int n = Errors == null ? 0 : Errors.Length;
			OPCError[] tmp = new OPCError[n + 1];
			if (n > 0) Errors.CopyTo(tmp, 0);
			tmp[n] = GetOPCError(name, LocaleID);
			// Replaces the caller's array reference, which is why Errors is passed by ref.
			Errors = tmp;
			return id;
		}
	}

	/// <summary>
	/// Conversions between OPC DA codes and XML-DA names.
	/// </summary>
	internal class OXConvert
	{
		/// <summary>
		/// Namespace of the plain XML schema types. Array types use the XML-DA namespace instead.
		/// </summary>
		internal const string XSD = "http://www.w3.org/2001/XMLSchema";

		/// <summary>VARIANT type code to the XML schema type (arrays: ArrayOfX of XML-DA).</summary>
		internal static XmlQualifiedName CvtDataType(short vt)
		{
			string name;
			// The mask keeps the low 12 bits, the base type, and drops flag bits such as the array
			// flag tested below.
			switch (vt & 0x0FFF)
			{
				case 2: name = "short"; break;
				case 3: name = "int"; break;
				case 4: name = "float"; break;
				case 5: name = "double"; break;
				case 6: name = "decimal"; break;
				case 7: name = "dateTime"; break;
				case 8: name = "string"; break;
				case 11: name = "boolean"; break;
				case 16: name = "byte"; break;
				case 17: name = "unsignedByte"; break;
				case 18: name = "unsignedShort"; break;
				case 19: name = "unsignedInt"; break;
				case 20: name = "long"; break;
				case 21: name = "unsignedLong"; break;
				// Any code not listed becomes anyType.
				default: name = "anyType"; break;
			}
			// With the array flag set, e.g. 0x2003 gives ArrayOfInt. The first letter is raised to
			// match the XML-DA array type names.
			if ((vt & 0x2000) != 0)
				return new XmlQualifiedName("ArrayOf" + Char.ToUpper(name[0]) + name.Substring(1), OpcErrorCode.NS);
			return new XmlQualifiedName(name, XSD);
		}

		/// <summary>OPC DA access rights (1 readable, 2 writeable) to the XML-DA name.</summary>
		internal static XmlQualifiedName CvtAccRights(short rights)
		{
			string name;
			// Only the two low bits count, so any higher bits in rights are ignored, and 0 gives
			// unknown.
			switch (rights & 3)
			{
				case 1: name = "readable"; break;
				case 2: name = "writable"; break;
				case 3: name = "readWritable"; break;
				default: name = "unknown"; break;
			}
			return new XmlQualifiedName(name, OpcErrorCode.NS);
		}
	}

	/// <summary>
	/// OPC DA quality word to the XML-DA quality.
	/// </summary>
	internal class OpcQualityConv
	{
		/// <summary>
		/// Codes[i] is the quality word, with the limit bits removed, that maps to Bits[i]. The two
		/// arrays must stay the same length and order.
		/// </summary>
		private static int[] Codes = { 0x00, 0x04, 0x08, 0x0C, 0x10, 0x14, 0x18, 0x1C, 0x20, 0x40, 0x44, 0x50, 0x54, 0x58, 0xC0, 0xD8 };
		private static qualityBits[] Bits =
			{
				qualityBits.bad, qualityBits.badConfigurationError, qualityBits.badNotConnected,
				qualityBits.badDeviceFailure, qualityBits.badSensorFailure, qualityBits.badLastKnownValue,
				qualityBits.badCommFailure, qualityBits.badOutOfService, qualityBits.badWaitingForInitialData,
				qualityBits.uncertain, qualityBits.uncertainLastUsableValue, qualityBits.uncertainSensorNotAccurate,
				qualityBits.uncertainEUExceeded, qualityBits.uncertainSubNormal, qualityBits.good,
				qualityBits.goodLocalOverride
			};

		internal static OPCQuality newQualityLimitStatus(Int16 quality)
		{
			OPCQuality q = new OPCQuality();
			// Drops the two low limit bits, leaving the quality and substatus bits.
			int bits = quality & 0xFC;
			// Sets a default from the two top bits alone, used when the substatus has no entry.
			// For example, 0x48 has no entry in Codes and stays uncertain.
			q.QualityField = (bits & 0xC0) == 0xC0 ? qualityBits.good : ((bits & 0xC0) == 0x40 ? qualityBits.uncertain : qualityBits.bad);
			// An exact match overrides the default: 0xC1 gives bits 0xC0 and so good, with limit
			// field 1.
			for (int i = 0; i < Codes.Length; i++)
				if (Codes[i] == bits) q.QualityField = Bits[i];
			q.LimitField = (limitBits)(quality & 3);
			// The high byte of the word goes to VendorField.
			q.VendorField = (byte)((quality >> 8) & 0xFF);
			return q;
		}
	}

	/// <summary>
	/// Subscription helpers.
	/// </summary>
	internal class SubsHlp
	{
		/// <summary>Puts the OPC DA quality into the item value.</summary>
		internal static void HndQuality(Int16 quality, ref ItemValue val)
		{
			// Replaces any quality already set on val with a new object built from the word.
			val.Quality = OpcQualityConv.newQualityLimitStatus(quality);
		}
	}

	internal class OpcXmlDa
	{
		/// <summary>
		/// The XML schema types a value can be sent as.
		/// </summary>
		internal class OpcType
		{
			/// <summary>The XML type of the value, or null when it cannot be sent in a reply.</summary>
			internal static XmlQualifiedName DetectType(object val)
			{
				// A null value has no type to detect, so it is reported as anyType.
				if (val == null) return new XmlQualifiedName("anyType", OXConvert.XSD);
				if (val is XmlQualifiedName) return new XmlQualifiedName("QName", OXConvert.XSD);
				if (val is OPCQuality) return new XmlQualifiedName("OPCQuality", OpcErrorCode.NS);
				Type t = val.GetType();
				bool arr = t.IsArray;
				if (arr)
				{
					// Only one-dimensional arrays map to an ArrayOf type; a multi-dimensional one
					// cannot be sent.
					if (t.GetArrayRank() != 1) return null;
					t = t.GetElementType();
				}
				short vt;
				// Maps the .NET type to its VARIANT code, so .NET and OPC DA values share the
				// names of CvtDataType. For example, int[] gives 3 | 0x2000 and so ArrayOfInt.
				switch (Type.GetTypeCode(t))
				{
					case TypeCode.Int16: vt = 2; break;
					case TypeCode.Int32: vt = 3; break;
					case TypeCode.Single: vt = 4; break;
					case TypeCode.Double: vt = 5; break;
					case TypeCode.Decimal: vt = 6; break;
					case TypeCode.DateTime: vt = 7; break;
					case TypeCode.String: vt = 8; break;
					case TypeCode.Boolean: vt = 11; break;
					case TypeCode.SByte: vt = 16; break;
					case TypeCode.Byte: vt = 17; break;
					case TypeCode.UInt16: vt = 18; break;
					case TypeCode.UInt32: vt = 19; break;
					case TypeCode.Int64: vt = 20; break;
					case TypeCode.UInt64: vt = 21; break;
					// Types with no case, such as char or object, give null, and so do arrays of
					// them.
					default: return null;
				}
				return OXConvert.CvtDataType((short)(arr ? vt | 0x2000 : vt));
			}
		}
	}
}
