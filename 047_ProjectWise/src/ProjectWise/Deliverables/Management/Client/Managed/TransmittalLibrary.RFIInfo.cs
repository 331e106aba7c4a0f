/*
 * Loads one RFI package, and for some callers its project, through the WSG client. Each method
 * builds its package, recipient and project requests, adds them to one multiple-request scope and
 * calls Execute once. Only after that does it read each request's Response. Submittal RFIs also
 * fetch their recipients and attach them to the package before conversion. Every path ends in
 * PWRFI.From with storage settings fetched separately, and the project variants also return
 * project info through an out parameter.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed
{
    using Bentley.ManagedClient.Common;
    using BTS.Utilities.Enums;
    using BTSTypes;
    using BtsAudit;
    using ManagedClient.Common.Interop;
    using System;
    using System.Linq;
    using System.Linq.Expressions;
    using WSGSharp;
    using SortBy=WSGSharp.SortByEnum;
    using VDR.Service.Types.Enums;
    using ProjectWise.Managed.API;

    public partial class TransmittalLibrary
    {
        /// <summary>
        /// Returns an outgoing RFI and reads its project in the same batch; isForDraft picks which
        /// project request is used, and projectInfo is only filled once both lookups succeed.
        /// </summary>
        public TransmittalTypes.PWRFI GetProjectAndRFIInfoByUri(ILogContext logScope, String bentleyConnectKey,bool isForDraft ,PackageId rfiUri, out TransmittalTypes.PWProjectInfo projectInfo, Guid projectGuid)
        {
            // Cleared first so that, when a lookup fails and an exception is thrown, the caller's
            // variable holds null rather than an earlier value.
            projectInfo = null;

            // The scope label carries the RFI and connect key, which ties the batched requests
            // together in the log context.
            IMultipleRequestContext mrc = logScope.StartMultipleRequestScope("RFI {0} and Project {1}".FormatInvariant(rfiUri, bentleyConnectKey));

            var outgoingRfiRequest = GetRFIPackage(m_wsgClient, rfiUri);
            mrc.Add(outgoingRfiRequest);

            var projectRequest = isForDraft ? GetTransmittalProjectForDraftsRequest(logScope, bentleyConnectKey) : GetMinimalTransmittalProjectRequest(logScope, bentleyConnectKey);
            mrc.Add(projectRequest);
            //Execute the requests
            mrc.Execute(m_wsgClient);

            var rfi = outgoingRfiRequest.Response;
            if (rfi == null)
            {
                throw new Exception(Properties.Resources.ErrorPackageNotFound);
            }
            // SingleOrDefault throws if more than one project comes back; zero projects give null
            // and the not-found error below.
            var project = projectRequest.Response.SingleOrDefault();
            if (project == null)
            {
                throw new Exception(Properties.Resources.ErrorProjectNotFound);
            }
            
            // ReadProjectInfo must run before AddMissingAttributes, which takes the ProjectWiseUri
            // and LinkedProjectID it produced.
            projectInfo = ReadProjectInfo(logScope, project, this.CurrentUser, projectGuid);
            AddMissingAttributes(logScope, bentleyConnectKey, projectInfo.ProjectWiseUri, project.Id, projectInfo.LinkedProjectID, projectGuid);

            // Classifications and the required flag come straight from the raw project record
            // here, while the submittal variant takes them from projectInfo.
            var rfiInfo = TransmittalTypes.PWRFI.From(bentleyConnectKey, logScope, rfi, this.CurrentUser, Helpers.ProjectInfoTranslator.GetEbStorageSettings(m_wsgClient, logScope, bentleyConnectKey, rfi)
                , project.Classifications, project.IsClassificationRequired
                );

            return rfiInfo;
        }

        /// <summary>
        /// Converts a submittal RFI with no project context, so From gets null classifications and
        /// false for the required flag.
        /// </summary>
        private TransmittalTypes.PWRFI GetSubmittalRFI(ILogContext logScope, PackageId rfiUri)
        {

            var incomingRfiRequest = GetSubmittalRFIPackage(m_wsgClient, rfiUri);

            var incomingPackageRecipient = GetSubmittalRfiPackageRecipients(m_wsgClient, rfiUri);

            var projectRequest = Helpers.ProjectInfoTranslator.GetProjectAttributesRequest(m_wsgClient, rfiUri.BentleyConnectKey);


            IMultipleRequestContext mrc = logScope.StartMultipleRequestScope("Get Package");
            mrc.Add(incomingRfiRequest);           
            mrc.Add(incomingPackageRecipient);
            mrc.Add(projectRequest);

            //Execute the requests
            mrc.Execute(m_wsgClient);

            var rfi = incomingRfiRequest.Response;

            var incomingRecipients = incomingPackageRecipient.Response;

            // A null recipient response counts as a missing package, so the RFI is never converted
            // without its recipients.
            if (rfi == null || incomingRecipients == null)
            {
                throw new Exception(Properties.Resources.ErrorPackageNotFound);
            }

            // Recipients arrive in a separate response and must be attached before From runs,
            // which reads them from the package.
            rfi.PackageRecipients = incomingRecipients.ToArray();

            var rfiInfo = TransmittalTypes.PWRFI.From(rfiUri.BentleyConnectKey, logScope, rfi, this.CurrentUser, Helpers.ProjectInfoTranslator.GetEbStorageSettings(m_wsgClient, logScope, rfiUri.BentleyConnectKey, incomingRfiRequest.Response), (string[])null, false);
            return rfiInfo;
        }

        private TransmittalTypes.PWRFI GetOutgoingRFI(ILogContext logScope, PackageId rfiUri)
        {
            var rfiRequest = GetRFIPackage(m_wsgClient, rfiUri);                          
            var projectRequest = Helpers.ProjectInfoTranslator.GetProjectAttributesRequest(m_wsgClient, rfiUri.BentleyConnectKey);
            var mrc = logScope.StartMultipleRequestScope("GetOutgoingRFI");
            // Add returns the scope, so both requests join the same batch in one chained call.
            mrc.Add(rfiRequest).Add(projectRequest);
            mrc.Execute(m_wsgClient);

            var rfi = rfiRequest.Response;
            if (rfi == null)
            {
                throw new Exception(Properties.Resources.ErrorPackageNotFound);
            }
            // FirstOrDefault tolerates a missing or repeated project; with none found,
            // classifications are null and classification is treated as not required.
            var project = projectRequest.Response.FirstOrDefault();

            var rfiInfo = TransmittalTypes.PWRFI.From(rfiUri.BentleyConnectKey, logScope, rfi, this.CurrentUser, Helpers.ProjectInfoTranslator.GetEbStorageSettings(m_wsgClient, logScope, rfiUri.BentleyConnectKey, rfiRequest.Response), project?.Classifications,
                                                       project != null && project.IsClassificationRequired
                                                       );
            return rfiInfo;
        }


        /// <summary>
        /// Submittal counterpart of GetProjectAndRFIInfoByUri: same batching and out parameter,
        /// plus a recipient request whose response is attached to the package.
        /// </summary>
        private TransmittalTypes.PWRFI GetProjectAndSubmittalRFIInfoByUri(ILogContext logScope, String bentleyConnectKey, PackageId rfiUri, bool isForDraft, out TransmittalTypes.PWProjectInfo projectInfo, Guid projectGuid)
        {
            projectInfo = null;

            IMultipleRequestContext mrc = logScope.StartMultipleRequestScope("RFI {0} with recipients and Project {1}".FormatInvariant(rfiUri, bentleyConnectKey));

            var incomingRfiRequest = GetSubmittalRFIPackage(m_wsgClient, rfiUri);
            mrc.Add(incomingRfiRequest);

            var incomingPackageRecipient = GetSubmittalRfiPackageRecipients(m_wsgClient, rfiUri);
            mrc.Add(incomingPackageRecipient);

            var projectRequest = isForDraft ? GetTransmittalProjectForDraftsRequest(logScope, bentleyConnectKey) : GetMinimalTransmittalProjectRequest(logScope, bentleyConnectKey);
            mrc.Add(projectRequest);
            //Execute the requests
            mrc.Execute(m_wsgClient);

            var rfi = incomingRfiRequest.Response;
            var incomingRecipients = incomingPackageRecipient.Response;

            // The package and recipient checks come before the project check, so a missing package
            // is reported even when the project is missing too.
            if (rfi == null || incomingRecipients == null)
            {
                throw new Exception(Properties.Resources.ErrorPackageNotFound);
            }

            rfi.PackageRecipients = incomingRecipients.ToArray();

            // As in the outgoing variant, more than one project throws and none gives the
            // project-not-found error.
            var project = projectRequest.Response.SingleOrDefault();
            if (project == null)
            {
                throw new Exception(Properties.Resources.ErrorProjectNotFound);
            }

            projectInfo = ReadProjectInfo(logScope, project, this.CurrentUser, projectGuid);
            AddMissingAttributes(logScope, bentleyConnectKey, projectInfo.ProjectWiseUri, project.Id, projectInfo.LinkedProjectID, projectGuid);
            // Uses the classifications as read into projectInfo, so any handling ReadProjectInfo
            // applies to them carries into the RFI.
            var rfiInfo = TransmittalTypes.PWRFI.From(bentleyConnectKey, logScope, rfi, this.CurrentUser, Helpers.ProjectInfoTranslator.GetEbStorageSettings(m_wsgClient, logScope, bentleyConnectKey, rfi),
                projectInfo.AvailableClassifications, projectInfo.IsClassificationRequired
                );

            return rfiInfo;
        }




    }
}
