/*
 * Specializes IGetClass for IncomingRfiRecipient and declares nothing more.
 */
namespace BTSTypes
{
    public interface IIncomingRfiRecipientClass : IGetClass<IncomingRfiRecipient>
    {
    }
}
