/*
 * Exposes item responses through GetUpdateClass, forwarding the client and class name.
 */
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageItemResponseClass : GetUpdateClass<IncomingPackageItemResponse>,
        IIncomingPackageItemResponseClass
    {
        public IncomingPackageItemResponseClass(Client client, string className) : base(client, className)
        {
        }
    }
}
