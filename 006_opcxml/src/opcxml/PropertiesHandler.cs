/*
 * Answers an XML DA GetProperties request by querying an OPC DA server. Three parallel static
 * tables map standard property numbers to their XML DA names and descriptions. The lookup helpers
 * scan these tables by index, so all three must keep the same length and order. CallHandler builds
 * one reply per requested item and selects either all available properties or only the named ones.
 * It can also read their values, converting data type, quality, access rights and EU type to their
 * XML forms. Errors are appended to the shared Errors array and referenced by ID from the item or
 * property replies.
 */
using System;
using System.Xml;

using xmldanet;
using xmldanet.xmlda;
using opcxml;
using OPCDA.NET;

namespace opcxml
{
	/// <summary>
	/// Properties Handler.
	/// </summary>
	internal class PropertiesHandler
		{
		/// <summary>
		/// Entry x here pairs with entry x of PropertyIdDef and PropertyDescrDef; e.g. index 1
		/// holds 2, "value" and "Item Value".
		/// </summary>
		private static int[] PropertyNumDef =
			{
				1,
				2,
				3,
				4,
				5,
				6,
				7,
				8,
				100,
				101,  
				102,
				103,
				104,
				105,
				106,
				107,
				108,
				200,
				201,
				202,
				203,
				204,
				205,
				206,
				207
			};

		private static String[] PropertyIdDef =
			{
				"dataType",
				"value",
				"quality",
				"timestamp",
				"accessRights",
				"scanRate",
				"euType",
				"euInfo",
				"engineeringUnits",
				"description",
				"highEU",
				"lowEU",
				"highIR",
				"lowIR",
				"closeLabel",
				"openLabel",
				"timeZone",
				"defaultDisplay",
				"foregroundColor",
				"backgroundColor",
				"blink",
				"bmpFile",
				"soundFile",
				"htmlFile",
				"aviFile" 
			};

		private static String[] PropertyDescrDef =
			{
				"Item Canonical DataType",
				"Item Value",
				"Item Quality",
				"Item Timestamp",
				"Item Access Rights",
				"Server Scan Rate",
				"Item EU Type",
				"Item EUInfo",
				"EU Units,  e.g. 'DEGC' or 'GALLONS'",
				"Item Description,  e.g. 'Evaporator 6 Coolant Temp'",
				"High EU, for 'analog' data only. This represents the highest value likely to be obtained in normal operation.",
				"Low EU, for 'analog' data only. This represents the lowest value likely to be obtained in normal operation.",
				"High Instrument Range,  for 'analog' data only. This represents the highest value that can be returned by the instrument.",
				"Low Instrument Range,  for 'analog' data only. This represents the lowest value that can be returned by the instrument.",
				"Contact Close Label,  for 'discrete' data only. This represents a string to be associated with this contact when it is in the closed (non-zero) state.",
				"Contact Open Label,  for 'discrete' data only. This represents a string to be associated with this contact when it is in the open (zero) state.",
				"Item Timezone,  the time difference (in minutes) between the item's UTC Timestamp and the local time in which the item value was obtained. See the OPCGroup TimeBias property. Also see the WIN32 TIME_ZONE_INFORMATION structure.",
				"Default Display,  the name of an operator display associated with this ItemID.",
				"Current Foreground Color,  e.g. #f00, #ff0000, Red, rgb(255,0,0),  or rgb(100%, 0%, 0%)",
				"Current Background Color,  e.g. #f00, #ff0000, Red, rgb(255,0,0),  or rgb(100%, 0%, 0%)",
				"Current Blink,  should a display of this item blink?",
				"BMP File,  e.g. file://C:/media/FIC101.bmp",
				"Sound File,  e.g. file://C:/media/FIC101.wav or file://C:/media/FIC101.mid",
				"HTML File,  e.g., http://www.mycompany.com/FIC101.HTML",
				"AVI File,  e.g., file://C:/media/FIC101.avi" 
			};

		/// <summary>
		/// Called when properties should be read.
		/// </summary>
		internal void CallHandler(OpcServer Srv, 
			RequestOptions Options, 
			ItemIdentifier[] ItemIDs, 
			XmlQualifiedName[] PropertyNames, 
			String ItemPath, 
			bool ReturnAllProperties,
			bool ReturnPropertyValues,
			out PropertyReplyList[] PropertyList, 
			ref OPCError[] Errors)
		{
			// There is one reply slot per requested item, in request order, and n indexes both the
			// items and the replies.
			PropertyList = new PropertyReplyList[ItemIDs.Length];

 			try
			{
				int n = 0;

				foreach (ItemIdentifier ii in ItemIDs)
				{
					int[] Properties = null;
					int res;
					String ipath = ii.ItemPath;
					ItemPropertyData[] ipropsa;

					OPCItemProperty[] availProps = null;

					// An item without its own path inherits the request-level ItemPath.
					if (ipath == null) ipath = ItemPath;

					PropertyList[n] = new PropertyReplyList();
					PropertyList[n].ItemPath = ipath;
					PropertyList[n].ItemName = ii.ItemName;

					try 
					{
						// If this call throws, availProps stays null and the item keeps its error
						// reply while the remaining items are still processed.
						res = Srv.QueryAvailableProperties(ii.ItemName, out availProps);

						if (res != ResultCode.S_OK) 
							PropertyList[n].ResultID = OpcErrorCode.AddErrorID(res, ref Errors, Options.LocaleID);
					} 
					catch 
					{
						PropertyList[n].ResultID = OpcErrorCode.AddErrorID("E_FAIL", ref Errors, Options.LocaleID);
					}

					// With no property list (the query failed, threw or returned none), the reply
					// keeps only its name and any error ID. n must still advance so later replies
					// stay aligned with their items.
					if (availProps == null)
					{
						n++;
						continue;
					}

					// iArr is sized for the case where every property is selected; z counts those
					// that pass, and only the first z entries are used.
					int[] iArr = new int[availProps.Length];

					int z = 0;
				
					foreach (OPCItemProperty tmp in availProps) 
					{
						// Numbers missing from the tables get a vendor-namespace name, so a
						// request matches them only by that name.
						XmlQualifiedName xname = GetPropertyQName(tmp.PropertyID, Options.LocaleID);
						
						bool also = false;

						if (ReturnAllProperties) also = true;
						else foreach (XmlQualifiedName xmlName in PropertyNames) if (xmlName == xname) {also = true;break;}

						if (also)
						{
							iArr[z] = tmp.PropertyID;
							z++;
						}
					}

					// When nothing matches, the reply's Properties stays null.
					if (z > 0) 
					{
						Properties = new int[z];
						PropertyList[n].Properties = new ItemProperty[z];
					
						for (int x=0;x<z;x++) 
						{
							Properties[x] = iArr[x];
							PropertyList[n].Properties[x] = new ItemProperty();
							PropertyList[n].Properties[x].Name = GetPropertyQName(Properties[x], Options.LocaleID);
							PropertyList[n].Properties[x].Description = GetPropertyDescription(Properties[x]);
						}	
	
						if (ReturnPropertyValues)
						{
							try 
							{
								// Values are requested for exactly the z selected IDs in the same
								// order, which is why ipropsa[x] is read as the result for
								// Properties[x].
								res = Srv.GetItemProperties(ItemPath + ii.ItemName, Properties,
									out ipropsa);

								if (res != ResultCode.S_OK) 
								{
									PropertyList[n].ResultID = OpcErrorCode.AddErrorID(res, ref Errors, Options.LocaleID);
								} 
								else 
								{
									for (int x=0;x<z;x++) 
									{
										if (ipropsa[x].Error == ResultCode.S_OK)
										{
											// dataType arrives as a numeric type code and is
											// replaced by its XML qualified name.
											if (ipropsa[x].PropertyID == 1) 
											{
												XmlQualifiedName xqn = OXConvert.CvtDataType(Convert.ToInt16(ipropsa[x].Data));	
												PropertyList[n].Properties[x].Value = xqn;
											}
											else if (ipropsa[x].PropertyID == 3)
											{
												// quality arrives as a 16-bit OPC DA quality word
												// and is converted to an OPCQuality.
												OPCQuality q = OpcQualityConv.newQualityLimitStatus(
													(Int16)ipropsa[x].Data);
												PropertyList[n].Properties[x].Value= q;
											} 
											else if (ipropsa[x].PropertyID == 5)
											{
												// For accessRights, only the local name of the
												// converted qualified name is stored.
												XmlQualifiedName xqn = OXConvert.CvtAccRights(Convert.ToInt16(ipropsa[x].Data));
												PropertyList[n].Properties[x].Value = xqn.Name;

											}
											else if (ipropsa[x].PropertyID == 7)
											{
												PropertyList[n].Properties[x].Value = ConvertEuType(
													Convert.ToInt16(ipropsa[x].Data));
											}
											else
											{
												PropertyList[n].Properties[x].Value = ipropsa[x].Data;
											}

											// A value whose type DetectType cannot map is dropped
											// to null, and the property carries an error ID
											// instead.
											if (OpcXmlDa.OpcType.DetectType(PropertyList[n].Properties[x].Value) == null)
											{
												PropertyList[n].Properties[x].ResultID = 
													OpcErrorCode.AddErrorID(
													unchecked((int)0xC0040004), 
													ref Errors, 
													Options.LocaleID);

												PropertyList[n].Properties[x].Value = null;
											}
										}
										else 
										{
											// A per-property failure marks only that property; the
											// other properties of the item keep their values.
											PropertyList[n].Properties[x].ResultID = 
												OpcErrorCode.AddErrorID(ipropsa[x].Error, ref Errors, 
												Options.LocaleID);
										}
									}
								}
							}
							catch 
							{
								// If reading values throws, the item gets E_FAIL, while properties
								// already listed keep their names and descriptions without values.
								PropertyList[n].ResultID = OpcErrorCode.AddErrorID("E_FAIL", ref Errors, Options.LocaleID);
							}
						}
					}
					n++;
				}
			} 
			catch (Exception) 
			{
				// The outer failure path rebuilds every reply from scratch with E_FAIL, replacing
				// any already completed. Here ItemPath is the item's own and is not inherited from
				// the request.
				int n = 0;
				foreach (ItemIdentifier ii in ItemIDs)
				{
					PropertyList[n] = new PropertyReplyList();
					PropertyList[n].ItemPath = ii.ItemPath;
					PropertyList[n].ItemName = ii.ItemName;
					PropertyList[n].ResultID = OpcErrorCode.AddErrorID("E_FAIL", ref Errors, Options.LocaleID);
					n++;
				}
			}
		}

		/// <summary>
		/// Get the Q-Name of the given property number.
		/// </summary>
		internal static XmlQualifiedName GetPropertyQName(int num, String LocaleId)
		{
			for (int x=0;x<PropertyNumDef.Length;x++)
				if (PropertyNumDef[x] == num) return new 
					XmlQualifiedName(PropertyIdDef[x],
									Ns.XMLDA); 

			// Unknown numbers become a name of their decimal text in a vendor namespace; e.g. 5001
			// gives "5001".
			return new XmlQualifiedName(num.ToString(),
				                        "http://OpcServerVendor.com");  
		}

		/// <summary>
		/// Get property description.
		/// </summary>
		internal static String GetPropertyDescription(int num)
		{
			for (int x=0;x<PropertyNumDef.Length;x++)
				if (PropertyNumDef[x] == num) return PropertyDescrDef[x];
			
			// Returns null for numbers not in the table.
			return null; 
		}

		/// <summary>
		/// Get property description.
		/// </summary>
		internal static String GetPropertyDescription(String Id)
		{
			// The loop bound comes from PropertyNumDef but indexes PropertyIdDef, so it relies on
			// the tables being equal in length.
			for (int x=0;x<PropertyNumDef.Length;x++)
				if (PropertyIdDef[x] == Id) return PropertyDescrDef[x];
			
			return null; 
		}

		/// <summary>
		/// Get property id.
		/// </summary>
		internal static int GetPropertyId(string name)
		{
			for (int x=0;x<PropertyIdDef.Length;x++)
				if (PropertyIdDef[x] == name) return PropertyNumDef[x];
			
			// No table entry uses 0, so 0 serves as the not-found result.
			return 0; 
		}

		/// <summary>
		/// Convert an OPC DA euType value to its XML DA euType name.
		/// </summary>
		internal static String ConvertEuType(Int16 opcdaEuType)
		{
			// Any value other than 1 or 2, including 0 or a negative one, yields "noEnum".
			if (opcdaEuType == 2) return "enumerated";
			if (opcdaEuType == 1) return "analog";

			return "noEnum"; 
		}
	}
}
