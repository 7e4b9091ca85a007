/*
 * Carries the option flags a request sends as XML attributes in the OPC XML-DA 1.0 namespace; the
 * serializer leaves out any flag that equals its declared default.
 */
using System;
using System.Xml.Serialization;
using System.ComponentModel;

namespace localhost
{
	[XmlTypeAttribute(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public class RequestOptions
	{
		[XmlAttributeAttribute()][DefaultValueAttribute(false)]
		public bool ReturnDiagnosticInfo;
		
		[XmlAttributeAttribute()][DefaultValueAttribute(false)]
		public bool ReturnItemTime;
		
		[XmlAttributeAttribute()][DefaultValueAttribute(false)]
		public bool ReturnItemPath;

		[XmlAttributeAttribute()][DefaultValueAttribute(true)]
		public bool ReturnErrorText = true;
	
		[XmlAttributeAttribute()][DefaultValueAttribute(false)]
		public bool ReturnItemName;

		[XmlAttributeAttribute()]
		public DateTime RequestDeadline;
		
		/// <summary>
		/// XmlSerializer writes RequestDeadline only when this flag is true, so it must be set
		/// along with the deadline.
		/// </summary>
		[XmlIgnoreAttribute()]
		public bool RequestDeadlineSpecified;
		
		[XmlAttributeAttribute()]
		public string ClientRequestHandle;
		
		[XmlAttributeAttribute()]
		public string LocaleID;		
    }
}
