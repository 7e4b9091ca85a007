using System;

namespace OpcDXClient
{
	/// <summary>
	/// Summary description for ProxyServer.
	/// </summary>
	public class ProxyServer
	{
		/// <summary>
		/// Address and Port only apply when UseProxy is set.
		/// </summary>
		public bool UseProxy;
		public String Address;
		public int Port;
	}
}
