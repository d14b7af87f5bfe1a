/*
 * Hands out the shared proxy objects: each call returns the single device-link proxy or the single
 * local proxy, creating it on first use, so repeated calls give back the same object.
 */
using Welbetor.FM.FMHCSyncTool.Component.Comm.Proxy;

namespace Welbetor.FM.FMHCSyncTool.Component.Comm
{
    public class CommunicatorProxyFactory
    {
        public CommunicatorProxyFactory()
        {
        }

        public CommunicatorProxy CreateHCCommunicatorProxy()
        {
            return HCCommunicatorProxy.GetInstance();
        }

        public CommunicatorProxy CreateLocalCommunicatorProxy()
        {
            return LocalCommunicatorProxy.GetInstance();
        }
    }
}
