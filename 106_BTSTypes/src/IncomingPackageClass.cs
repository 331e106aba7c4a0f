/*
 * Exposes incoming packages through GetUpdateClass, forwarding the client and class name to it.
 */
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageClass : GetUpdateClass<IncomingPackage>, IIncomingPackageClass
    {
        public IncomingPackageClass(Client client, string className) : base(client, className)
        {
        }
    }
}
