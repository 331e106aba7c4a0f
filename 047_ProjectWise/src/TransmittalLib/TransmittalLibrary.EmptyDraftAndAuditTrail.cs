/*
 * Members of the transmittal library that work with the project store through WsgClient. One
 * member replaces a project code that parses as a Guid with the zero-padded project id. Another
 * resolves a purpose id by matching its name. A third prepares an empty draft from the active
 * datasource. The last converts a package's audit records into PWAuditRecord items.
 */
using BTSTypes;
using System;
using System.Collections.Generic;
using System.Linq;
using TransmittalLib.Helpers;
using TransmittalTypes;

namespace TransmittalLib
{
    public partial class TransmittalLibrary
    {
        void CheckProjectCode(string repositoryId, int projectId, Guid wsgPrGuid, string wsgPrCode)
        {
            Guid gCode;
            // Only a code that parses as a Guid is replaced; any other code is kept.
            if (Guid.TryParse(wsgPrCode, out gCode))
            {
                // Pads to nine digits, so project 42 becomes "000000042".
                var newCode = projectId.ToString("000000000");

                WsgClient.Projects.Update(repositoryId, wsgPrGuid, new BTSTypes.Project
                {
                    Code = newCode
                }, x => x.Code);
            }
        }

        static Guid LoadOutgoingTransmittalPurposeId(BTSTypes.ProjectPurpose[] projectPurposes, TransmittalTypes.TransmittalPurpose purpose)
        {
            if ((null != purpose.Name) && null != projectPurposes)
            {
                var ps = projectPurposes.Where(x => x.Name == purpose.Name);
                // A null name, a null array, no match or several same-named purposes all yield
                // Guid.Empty.
                if (1 == ps.Count())
                {
                    return ps.First().Id;
                } 
            }

            return Guid.Empty;
        }

        public PWProjectInfo InitializeEmptyDraft(int projectId, out Guid projectGuid, out TransmittalTypes.ValidationParameter[] validationParameters)
        {
            validationParameters = TransmittalLib.Helpers.ProjectInfoTranslator.GetValidationParameters();
            return GetPortalProjectInfo(projectId, ProjectWise.Datasource.CreateFromActive(), out projectGuid);
        }

        public IEnumerable<PWAuditRecord> GetPackageAuditTrail(PackageId transmittalUri)
        {
            Guid packageId = transmittalUri.Id;
            var tsAuditRecords = WsgClient.Operations.GetPackageAudit(transmittalUri.BentleyConnectKey, packageId, null);
            var tsAuditTrail = AuditTrailCollector.CreateModel(tsAuditRecords, false);
            // Select is deferred, so records are mapped only when the caller enumerates the
            // result.
            return tsAuditTrail.Select(a => new PWAuditRecord
            {
                User = a.UserName,
                DateTime = a.TimeStamp,
                Action = a.Action,
                Details = a.Details,
            });
        }
    }
}
