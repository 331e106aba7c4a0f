/*
 * Loads an RFI package through the WSG client and turns it into a PWRFI, optionally with its
 * recipients and the owning project's details. Each method first builds its request messages,
 * sends them together in one ExecuteMultipartRequest call, then reads each query's Response. A
 * missing package, recipient list or project raises an exception with a resource message. The
 * submittal paths attach recipients to the package before conversion and pass the current user,
 * while the outgoing path does neither.
 */
namespace TransmittalLib
{
    using System;
    using System.Linq;
    using BTSTypes;
    using ProjectWise;
    using ProjectWise.Deliverables.Management.Client.Managed;
    using WSGSharp;
    using TransmittalLib.Helpers;
    using TransmittalTypes;
    using PWRFI = TransmittalTypes.PWRFI;

    public partial class TransmittalLibrary
    {
        /// <summary>
        /// Fetches a submittal RFI package and its recipients in one round trip and converts them,
        /// keyed by the BentleyConnectKey of rfiUri.
        /// </summary>
        private PWRFI GetSubmittalRFI(PackageId rfiUri)
        {
            var packageQuery = GetSubmittalRFIPackage(this.WsgClient, rfiUri);
            var receipientQuery = GetSubmittalRfiPackageRecipients(this.WsgClient, rfiUri);
            // The queries' Response values are read only after this batch runs, so the reads must
            // come after it.
            this.WsgClient.ExecuteMultipartRequest(new ICrudRequestMessage[] { packageQuery, receipientQuery }, null);

            var package = packageQuery.Response;
            var receipients = receipientQuery.Response;
            if (package == null || receipients == null)
            {
                throw new Exception(Properties.Resources.ErrorPackageNotFound);
            }

            package.PackageRecipients = receipients.ToArray();
            return PWRFI.From(rfiUri.BentleyConnectKey, package, this.CurrentUser);
        }

        /// <summary>
        /// Follows the submittal path but sends no recipient query and passes no current user to
        /// the conversion.
        /// </summary>
        private PWRFI GetOutgoingRFI(PackageId rfiUri)
        {
            var packageQuery = GetRFIPackage(this.WsgClient, rfiUri);
            this.WsgClient.ExecuteMultipartRequest(new ICrudRequestMessage[] { packageQuery }, null);

            var package = packageQuery.Response;
            if (package == null)
            {
                throw new Exception(Properties.Resources.ErrorPackageNotFound);
            }

            return PWRFI.From(rfiUri.BentleyConnectKey, package);
        }

        /// <summary>
        /// Resolves the local project id through the active datasource, then fetches the package,
        /// its recipients and the Bentley project in one batch, returning the project details and
        /// GUID through the out parameters.
        /// </summary>
        private PWRFI GetProjectAndSubmittalRFIInfoByUri(int projectId, PackageId RFIUri, out PWProjectInfo projectInfo, out Guid projectGuid, out ValidationParameter[] validationParameters)
        {
            projectInfo = null;
            validationParameters = ProjectInfoTranslator.GetValidationParameters();
            var ds = Datasource.CreateFromActive();
            var pwProjectId = ds.Projects.MakeFromLocalId(projectId);
            // The out GUID is the ProjectWise project's PersistentId and is set before any request
            // runs.
            projectGuid = pwProjectId.PersistentId;
            var projectBCId = GetExistingBCProjectId(ds, pwProjectId);
            var packageQuery = GetSubmittalRFIPackage(WsgClient, RFIUri);
            var receipientQuery = GetSubmittalRfiPackageRecipients(WsgClient, RFIUri);
            // The projection asks for attributes, settings, purposes with responses, manager and
            // controller emails, and participants with accounts, so one request returns the
            // project with these related records.
            var projectQuery = WsgClient.Projects.GetAllRequest(projectBCId, x => new
            {
                x,
                x.Attributes,
                x.NumberingSettings,
                x.NotificationSettings,
                Purposes = x.Purposes.Select(p => new
                {
                    p,
                    p.Responses,
                }),
                ProjectManager = new
                {
                    Account = new
                    {
                        Email = x.ProjectManager.Account.Email,
                    },
                },
                DocumentController = new
                {
                    Account = new
                    {
                        Email = x.DocumentController.Account.Email,
                    },
                },
                Participants = x.ProjectParticipants.Select(pp => new
                {
                    pp,
                    pp.Account
                }),
            },
            x => x.BentleyConnectKey == GetExistingBCProjectId(ds, pwProjectId));

            WsgClient.ExecuteMultipartRequest(new ICrudRequestMessage[] { packageQuery, receipientQuery, projectQuery }, null);

            var package = packageQuery.Response;
            var receipients = receipientQuery.Response;
            if (package == null || receipients == null)
            {
                throw new Exception(Properties.Resources.ErrorPackageNotFound);
            }

            package.PackageRecipients = receipients.ToArray();

            // SingleOrDefault yields null when nothing matches, which raises ErrorProjectNotFound,
            // and throws if more than one project matches.
            var project = projectQuery.Response.SingleOrDefault();
            if (project == null)
            {
                throw new Exception(Properties.Resources.ErrorProjectNotFound);
            }

            projectInfo = ProjectInfoTranslator.ReadProjectInfo(project, this.CurrentUser, pwProjectId);
            // Runs only after projectInfo is read, since it takes ProjectWiseUri and
            // LinkedProjectID from it.
            AddMissingAttributes(ds, projectBCId, projectInfo.ProjectWiseUri, project.Id, projectInfo.LinkedProjectID, pwProjectId);

            // Unlike GetSubmittalRFI, the key here is the project's Bentley id found above rather
            // than the one in RFIUri.
            var retVal = PWRFI.From(projectBCId, package, this.CurrentUser);
            return retVal;
        }
    }
}
