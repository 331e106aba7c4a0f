/*
 * Exposes incoming RFIs through GetUpdateClass, forwarding the client and class name.
 */
using WSGSharp;

namespace BTSTypes
{
    public class IncomingRFIClass : GetUpdateClass<IncomingRFI>, IIncomingRFIClass
    {
        public IncomingRFIClass(Client client, string className) : base(client, className)
        {
        }
    }
}
