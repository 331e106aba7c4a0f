/*
 * Holds two types. One is a GetClass access class for answer files. The other is a record tying an
 * answer to another package by PackageId, an IsIncomingPackage flag and a PackageType.
 */
using WSGSharp;
using System;

namespace BTSTypes
{
    public class OutgoingRFIQuestionAnswerFileClass : GetClass<OutgoingRFIQuestionAnswerFile>, IOutgoingRFIQuestionAnswerFileClass
    {
        public OutgoingRFIQuestionAnswerFileClass(Client client, string className) : base(client, className)
        {
        }
    }

    public class OutgoingRfiQuestionAnswerRelatedPackage : BtsEntity
    {
        [RelatedClass("OutRFIQstnAnswr_OutRFIQstnAnswrRltdPckgs", "OutRFIQstnAnswr", WSGSharp.Direction.ToClass)]
        public OutgoingRFIQuestionAnswer Answer { get; set; }

        /// <summary>
        /// Stored as a bare Guid, not as a RelatedClass link like Answer.
        /// </summary>
        public Guid PackageId { get; set; }

        public bool IsIncomingPackage { get; set; }

        public BRIRIBEX.Model.Enum.PackageType Type { get; set; }
    }
}
