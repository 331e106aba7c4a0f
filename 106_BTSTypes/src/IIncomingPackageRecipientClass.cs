/*
 * Specializes IGetClass to IncomingPackageRecipient with an empty body.
 */
namespace BTSTypes
{
    public interface IIncomingPackageRecipientClass : IGetClass<IncomingPackageRecipient>
    {
    }
}
