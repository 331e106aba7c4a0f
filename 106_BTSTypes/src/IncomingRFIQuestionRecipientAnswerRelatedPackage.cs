/*
 * Records a package related to a recipient answer by Guid, incoming flag and PackageType. Answer
 * is the One side of the relationship that IncomingRfiQuestionRecipientAnswer.RelatedPackages
 * declares. Its wrapper derives from CreateGetDeleteClass and adds nothing beyond passing client
 * and class name to the base.
 */
using System;
using BRIRIBEX.Model.Enum;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingRfiQuestionRecipientAnswerRelatedPackage : BtsEntity
    {
        public Guid PackageId { get; set; }
        public bool IsIncomingPackage { get; set; }
        public PackageType Type { get; set; }

        [RelatedClass("IncRFIQstnRcpntAnswr_IncRFIQstnRcpntAnswrRltdPckgs", "IncRFIQstnRcpntAnswr", Direction.One)]
        public IncomingRfiQuestionRecipientAnswer Answer { get; set; }
    }

    public class IncomingRfiQuestionRecipientAnswerRelatedPackageClass : CreateGetDeleteClass<IncomingRfiQuestionRecipientAnswerRelatedPackage>, IIncomingRfiQuestionRecipientAnswerRelatedPackageClass
    {
        public IncomingRfiQuestionRecipientAnswerRelatedPackageClass(Client client, string className)
            : base(client, className)
        { }
    }
}
