using System;
using System.Linq;

using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using WSGSharp;
using BTSTypes;
using BRIRIBEX.Model.Enum;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using Bentley.Deliverables.Gateway;
using Bentley.Deliverables.Gateway.Helpers;
using Bentley.Deliverables.Gateway.Properties;

using Eb.Client;


namespace Bentley.Deliverables.Gateway
{
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        /// <summary>
        /// Gets an RFI package and returns a representation of it.
        /// </summary>
        /// <param name="rfiUri">The ID for the <see cref="OutgoingRFI"/> whose information should be retrieved.</param>
        private Bentley.Deliverables.Gateway.TransmittalTypes.PWRFI GetOutgoingRFI(ILogContext logScope, PackageId rfiUri)
        {
            var rfiRequest = GetRFIPackage(m_wsgClient, rfiUri);

            // project information (for classifications)
            var projectUri = Bentley.Deliverables.Gateway.Helpers.ProjectInfoTranslator.GetProjectAttributesRequest(m_wsgClient, rfiUri.BentleyConnectKey);

            logScope.StartMultipleRequestScope("GetOutgoingRFI", rfiRequest, projectUri).Execute(m_wsgClient); // batch the above requests

            // 'RFI' required
            var rfi = rfiRequest.GetResponseAsync().Result;
            if (rfi == null)
                throw new Exception(Resources.ErrorPackageNotFound);

            // 'project' may not be, it is what it is
            var project = projectUri.GetResponseAsync().Result.FirstOrDefault();

            return TransmittalTypes.PWRFI.From(
                rfiUri.BentleyConnectKey,
                logScope,
                rfi,
                CurrentUser, // we can't check permissions ourselves, so just assume it is correct
                Bentley.Deliverables.Gateway.Helpers.ProjectInfoTranslator.GetEbStorageSettings(m_wsgClient, logScope, rfiUri.BentleyConnectKey, rfi),
                project?.Classifications,
                project != null && project.IsClassificationRequired);
        }

        /// <summary>
        /// Gets a submittal RFI with recipients and project based on an input uri.
        /// </summary>
        private Bentley.Deliverables.Gateway.TransmittalTypes.PWRFI GetProjectAndSubmittalRFIInfoByUri(ILogContext logScope, string bentleyConnectKey, PackageId rfiUri, bool isForDraft, out Bentley.Deliverables.Gateway.TransmittalTypes.PWProjectInfo projectInfo, Guid projectGuid)
        {
            projectInfo = null;

            // build request
            var br = logScope.StartMultipleRequestScope($"RFI {rfiUri} with recipients and Project {bentleyConnectKey}");

            // RFI
            var rfiRequest = GetSubmittalRFIPackage(m_wsgClient, rfiUri);
            br.Add(rfiRequest);

            // Recipients of RFI
            var rfiRecipientsRequest = GetSubmittalRfiPackageRecipients(m_wsgClient, rfiUri);
            br.Add(rfiRecipientsRequest);

            // project
            // Return full project entity only for drafts to minimize amount of data for incoming transmittals
            var projectInfoRequest = isForDraft ? GetTransmittalProjectForDraftsRequest(logScope, bentleyConnectKey) : GetMinimalTransmittalProjectRequest(logScope, bentleyConnectKey);
            br.Add(projectInfoRequest);
            br.Execute(m_wsgClient);


            // retrieve the requests

            // 'RFI' required
            var rfi = rfiRequest.GetResponseAsync().Result;
            var rfiRecipients = rfiRecipientsRequest.GetResponseAsync().Result;
            if (rfi == null || rfiRecipients == null)
                throw new Exception(Resources.ErrorPackageNotFound);

            rfi.PackageRecipients = rfiRecipients.ToArray();

            var project = projectInfoRequest.GetResponseAsync().Result.SingleOrDefault();
            if (project == null)
                throw new Exception(Resources.ErrorProjectNotFound);

            projectInfo = ReadProjectInfo(logScope, project, CurrentUser, projectGuid);

            // add missing attributes
            AddMissingAttributes(logScope, projectInfo.ProjectWiseUri, project.Id, projectInfo.LinkedProjectID, projectGuid);

            return TransmittalTypes.PWRFI.From(
                bentleyConnectKey,
                logScope,
                rfi,
                CurrentUser, // we can't check permissions ourselves, so just assume it is correct
                Bentley.Deliverables.Gateway.Helpers.ProjectInfoTranslator.GetEbStorageSettings(m_wsgClient, logScope, bentleyConnectKey, rfi),
                projectInfo.AvailableClassifications,
                projectInfo.IsClassificationRequired);
        }


    }
}
