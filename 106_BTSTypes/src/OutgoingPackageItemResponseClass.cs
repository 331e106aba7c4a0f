/*
 * Read access to OutgoingPackageItemResponse records, with every operation inherited from
 * GetClass.
 */
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingPackageItemResponseClass : GetClass<OutgoingPackageItemResponse>, IOutgoingPackageItemResponseClass
    {
        public OutgoingPackageItemResponseClass(Client client, string className) : base(client, className)
        { }
    }
}
