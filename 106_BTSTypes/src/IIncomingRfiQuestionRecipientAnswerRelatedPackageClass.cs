/*
 * Applies ICreateGetDeleteClass to IncomingRfiQuestionRecipientAnswerRelatedPackage, with no
 * members of its own.
 */
namespace BTSTypes
{
    public interface IIncomingRfiQuestionRecipientAnswerRelatedPackageClass : ICreateGetDeleteClass<IncomingRfiQuestionRecipientAnswerRelatedPackage>
    {
    }
}
