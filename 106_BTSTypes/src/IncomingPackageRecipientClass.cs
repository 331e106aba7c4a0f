/*
 * Exposes package recipients through GetClass, forwarding the client and class name unchanged.
 */
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageRecipientClass : GetClass<IncomingPackageRecipient>, IIncomingPackageRecipientClass
    {
        public IncomingPackageRecipientClass(Client client, string className) : base(client, className)
        {
        }
    }
}
