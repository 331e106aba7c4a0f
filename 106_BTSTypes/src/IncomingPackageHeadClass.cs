/*
 * Exposes package heads through GetClass, forwarding the client and class name unchanged.
 */
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageHeadClass : GetClass<IncomingPackageHead>, IIncomingPackageHeadClass
    {
        public IncomingPackageHeadClass(Client client, string className) : base(client, className)
        {
        }
    }
}
