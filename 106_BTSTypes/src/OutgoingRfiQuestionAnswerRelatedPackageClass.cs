/*
 * Typed WSGSharp access class for OutgoingRfiQuestionAnswerRelatedPackage; only its constructor is
 * declared, passing client and className to GetClass.
 */
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingRfiQuestionAnswerRelatedPackageClass : GetClass<OutgoingRfiQuestionAnswerRelatedPackage>, IOutgoingRfiQuestionAnswerRelatedPackageClass
    {
        public OutgoingRfiQuestionAnswerRelatedPackageClass(Client client, string className) : base(client, className)
        {
        }
    }
}
