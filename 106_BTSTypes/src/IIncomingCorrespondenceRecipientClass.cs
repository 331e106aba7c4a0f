/*
 * No members here; the contract is IGetClass over IncomingCorrespondenceRecipient.
 */
namespace BTSTypes
{
    public interface IIncomingCorrespondenceRecipientClass : IGetClass<IncomingCorrespondenceRecipient>
    {
    }
}
