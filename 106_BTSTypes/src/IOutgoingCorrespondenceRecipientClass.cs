/*
 * Empty specialization of IGetClass for OutgoingCorrespondenceRecipient.
 */
namespace BTSTypes
{
    public interface IOutgoingCorrespondenceRecipientClass : IGetClass<OutgoingCorrespondenceRecipient>
    {
    }
}
