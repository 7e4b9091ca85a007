// Stand-in for clsOPCConnection of the OPC DA server toolkit BF315OPCProvider: the object the
// server publishes over .NET Remoting (TcpChannel 4788, URI "BF315OPCProvider", Singleton) so that
// an OPC client in another process reaches the item table. Provider is the one shared
// clsOPCProvider of this process, for the server's own instance and the Remoting singleton alike.
using System;

namespace BF315OPCProvider
{
    public class clsOPCConnection : MarshalByRefObject, IDisposable
    {
        private static readonly clsOPCProvider SharedProvider = new clsOPCProvider();
        private bool mDisposed;

        public override object InitializeLifetimeService() { return null; }

        /// <summary>The item table; Nothing once this connection is disposed.</summary>
        public clsOPCProvider Provider
        {
            get { return mDisposed ? null : SharedProvider; }
        }

        public void Dispose()
        {
            mDisposed = true;
        }
    }
}
