/*
 * Holds server status read from or written as OPC XML-DA 1.0 XML, with start time and product
 * version as attributes and the rest as elements.
 */
using System;
using System.Xml.Serialization;

namespace localhost
{
	[XmlTypeAttribute(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class ServerStatus
	{
		public string StatusInfo;

		public string VendorInfo;
		
		/// <summary>
		/// Each array entry is written as its own repeated element, with no wrapping element.
		/// </summary>
		[XmlElementAttribute("SupportedLocaleIDs")]
		public string[] SupportedLocaleIDs;
		
		[XmlElementAttribute("SupportedInterfaceVersions")]
		public interfaceVersion[] SupportedInterfaceVersions;
		
		[XmlAttributeAttribute()]
		public DateTime StartTime;
		
		[XmlAttributeAttribute()]
		public string ProductVersion;
	}
}
