/*
 * Exposes a purchase-order check through a GUID-tagged class and interface, and forwards each call
 * to the SOAP client in the localhost namespace.
 */
using System;
using BTCheckAvailabilityProxy.localhost;
using System.Runtime.InteropServices;

namespace BTCheckAvailabilityProxy
{
    [Guid("30E2D527-4569-4e5a-BF10-3F8F584923E4")]
    public class CheckAvailability : ICheckAvailability
    {
        public CheckAvailability()
        {
        }

        public bool CheckPO(string po, out string ProcessedPO)
        {
            // A new client is created on every call, so each call uses the endpoint URL that the
            // client's constructor sets.
            BTCheckAvailabilityProxy.localhost.CheckAvailability ws = new BTCheckAvailabilityProxy.localhost.CheckAvailability();
            return ws.CheckPO(po, out ProcessedPO);
        }
    }

    [Guid("08C713B0-D983-4144-8580-FC677872EEA3")]
    public interface ICheckAvailability
    {
        bool CheckPO(string po, out string ProcessedPO);
    }
}
