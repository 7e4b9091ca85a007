/*
 * Declares the single XML-DA interface version, serialized in the XML-DA namespace.
 */
using System;
using System.Xml.Serialization;

namespace localhost
{
	[XmlTypeAttribute(Namespace="http://opcfoundation.org/webservices/XMLDA/1.0/")]
	public enum interfaceVersion
	{
		XML_DA_Version_1_0,
	}
}
