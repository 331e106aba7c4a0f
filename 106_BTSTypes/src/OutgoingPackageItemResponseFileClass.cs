/*
 * Read access to OutgoingPackageItemResponseFile records, with all behaviour inherited from
 * GetClass.
 */
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingPackageItemResponseFileClass : GetClass<OutgoingPackageItemResponseFile>, IOutgoingPackageItemResponseFileClass
    {
        public OutgoingPackageItemResponseFileClass(Client client, string className) : base(client, className)
        { }
    }
}
