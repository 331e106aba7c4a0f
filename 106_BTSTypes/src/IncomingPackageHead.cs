/*
 * A package shape with issue and recall data, a package type and a confidentiality flag, but with
 * none of the related collections that IncomingPackage declares.
 */
using System;
using BRIRIBEX.Model.Enum;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageHead : Package
    {
        public DateTime IssuedDate;
        public DateTime? RecalledDate;
        /// <summary>
        /// These two due dates are non-nullable here, unlike in IncomingPackage.
        /// </summary>
        public DateTime AcknowledgeDueDate;
        public DateTime ResponseDueDate;
        public ExternalRecipientInfo IssuedBy;
        public ExternalRecipientInfo RecalledBy;

        public string RecallReason { get; set; }

        private string m_issuedByInfo;
        /// <summary>
        /// The setter parses the string into IssuedBy through ExternalRecipientInfo.GetObject, and
        /// the getter returns IssuedBy.Email unless IssuedBy is null. RecalledByInfo below works
        /// the same way.
        /// </summary>
        public string IssuedByInfo
        {
            get { return IssuedBy == null ? m_issuedByInfo : IssuedBy.Email; }
            set
            {
                m_issuedByInfo = value;
                IssuedBy = ExternalRecipientInfo.GetObject(m_issuedByInfo);
            }
        }

        private string m_recalledByInfo;
        public string RecalledByInfo
        {
            get { return RecalledBy == null ? m_recalledByInfo : RecalledBy.Email; }
            set
            {
                m_recalledByInfo = value;
                RecalledBy = ExternalRecipientInfo.GetObject(m_recalledByInfo);
            }
        }

        public PackageType Type { get; set; }

        public bool IsConfidential { get; set; }
    }
}
