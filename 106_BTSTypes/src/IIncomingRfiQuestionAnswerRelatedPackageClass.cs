/*
 * Empty interface that applies IGetClass to IncomingRfiQuestionAnswerRelatedPackage.
 */
namespace BTSTypes
{
    public interface IIncomingRfiQuestionAnswerRelatedPackageClass : IGetClass<IncomingRfiQuestionAnswerRelatedPackage>
    {
    }
}
