/*
 * Exposes package items through GetClass, forwarding the client and class name unchanged.
 */
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageItemClass : GetClass<IncomingPackageItem>, IIncomingPackageItemClass
    {
        public IncomingPackageItemClass(Client client, string className) : base(client, className)
        {
        }
    }
}
