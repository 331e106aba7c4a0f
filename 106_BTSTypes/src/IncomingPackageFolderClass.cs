/*
 * Exposes incoming package folders through GetClass, forwarding the client and class name
 * unchanged.
 */
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageFolderClass : GetClass<IncomingPackageFolder>, IIncomingPackageFolderClass
    {
        public IncomingPackageFolderClass(Client client, string className) : base(client, className)
        {
        }
    }
}
