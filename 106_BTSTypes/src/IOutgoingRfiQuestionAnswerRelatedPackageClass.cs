/*
 * Applies IGetClass to OutgoingRfiQuestionAnswerRelatedPackage and declares nothing else.
 */
namespace BTSTypes
{
    public interface IOutgoingRfiQuestionAnswerRelatedPackageClass : IGetClass<OutgoingRfiQuestionAnswerRelatedPackage>
    {
    }
}
