/*
 * Records a package related to an incoming RFI answer by its Guid, whether it is an incoming
 * package, and its PackageType. Answer is the One side of the relationship that
 * IncomingRFIQuestionAnswer.RelatedPackages declares. The wrapper derives from GetClass and only
 * passes client and class name to its base.
 */
using System;
using BRIRIBEX.Model.Enum;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingRfiQuestionAnswerRelatedPackage : BtsEntity
    {
        public Guid PackageId { get; set; }
        public bool IsIncomingPackage { get; set; }
        public PackageType Type { get; set; }

        [RelatedClass("IncRFIQstnAnswr_IncRFIQstnAnswrRltdPckgs", "IncRFIQstnAnswr", Direction.One)]
        public IncomingRFIQuestionAnswer Answer { get; set; }
    }

    public class IncomingRfiQuestionAnswerRelatedPackageClass : GetClass<IncomingRfiQuestionAnswerRelatedPackage>, IIncomingRfiQuestionAnswerRelatedPackageClass
    {
        public IncomingRfiQuestionAnswerRelatedPackageClass(Client client, string className)
            : base(client, className)
        { }
    }
}
