/*
 * Data shape for a project's package subtype. It holds a name, a PackageType, a project id, and
 * default acknowledgement and response due days after issue, plus FromClass links to template
 * sets.
 */
using System;
using WSGSharp;
using System.Linq.Expressions;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
    public class PackageSubtype : BtsEntity
    {
        public string Name { get; set; }

        public PackageType PackageType { get; set; }

        public Guid ProjectId { get; set; }

        /// <summary>
        /// Paired with PackageSubtypeTemplatesSet.PackageSubtype by the shared relationship name.
        /// </summary>
        [RelatedClass("PckSbtp_PckgItemAttrTmplsSet", "PckgItemAttrTmplsSet", WSGSharp.Direction.FromClass)]
        public PackageSubtypeTemplatesSet[] TemplatablePropertySets { get; set; }

        public int DefaultAcknowledgementDueDaysAfterIssue { get; set; }

        public int DefaultResponseDueDaysAfterIssue { get; set; }
    }
}
