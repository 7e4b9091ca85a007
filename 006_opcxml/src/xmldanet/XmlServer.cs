using System;
using System.Windows.Forms;

namespace xmldanet
{
	/// <summary>
	/// The OPC XML-DA client that the programs use to reach a unit: an http: URL is served over
	/// SOAP, any other URL in process through opcxml.daGateway (see xmlda.OpcXmlDA).
	/// </summary>
	public class XmlServer : xmldanet.xmlda.OpcXmlDA
	{
		private Form ownerForm = null;

		public XmlServer(string url)
		{
			Url = url;
		}

		/// <summary>
		/// The owner form receives the data binding updates on its GUI thread.
		/// </summary>
		public XmlServer(Form owner, string url)
		{
			ownerForm = owner;
			Url = url;
		}

		public Form OwnerForm
		{
			get { return ownerForm; }
		}

		/// <summary>
		/// The release delay of the data binding is the OPC DA disconnect idle time (seconds).
		/// </summary>
		internal int ServerReleaseDelay
		{
			get { return OpcDaDisconnectIdleTime; }
		}

		/// <summary>
		/// True when the URL is an absolute, well-formed URL.
		/// </summary>
		public bool UrlIsValid(string url)
		{
			return url != null && Uri.IsWellFormedUriString(url, UriKind.Absolute);
		}
	}
}
