/*
 * Binds IGetUpdateClass to IncomingRfiQuestionRecipientAnswer with an empty body.
 */
namespace BTSTypes
{
    public interface IIncomingRfiQuestionRecipientAnswerClass : IGetUpdateClass<IncomingRfiQuestionRecipientAnswer>
    {
    }
}
