/*
 * Uses IDeleteClass alone for IncomingRfiQuestionRecipientAnswerAdvisoryAnswer and declares
 * nothing else.
 */
namespace BTSTypes
{
    public interface IIncomingRfiQuestionRecipientAnswerAdvisoryAnswerClass : IDeleteClass<IncomingRfiQuestionRecipientAnswerAdvisoryAnswer>
    {
    }
}
