// Stand-in for OPCDeviceInterface of the OPC DA server toolkit BF315OPCProvider: the base class of
// a device that serves the values of registered items. The server's clsGenericOPCInterface
// overrides the three members; the provider calls them with the handle the item was added with.
using System;

namespace BF315OPCProvider
{
    public class OPCDeviceInterface
    {
        public const short QUALITY_GOOD = 192;
        public const short QUALITY_BAD = 0;

        public virtual object ReadValue(long Handle) { return null; }

        public virtual short GetQuality(long Handle) { return QUALITY_GOOD; }

        public virtual bool WriteValue(long Handle, object Value) { return false; }
    }
}
