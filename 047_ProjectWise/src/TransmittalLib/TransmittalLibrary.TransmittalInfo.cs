/*
 * Loads one transmittal package with its project and returns it as a transmittal object, passing
 * back the project info, validation parameters and project GUID through out parameters. The
 * package, the project with its nested settings and current DX matrix, and the package's outgoing
 * recipients are fetched together in one multipart call on WsgClient. Both the package and the
 * project must exist, or an exception is thrown. If the package points to a DX matrix row that is
 * no longer in the project's current matrix, the row is remapped by name or flagged. The purpose
 * id is then resolved and MergeDraftWithProjectWise is called last.
 */
namespace TransmittalLib
{
    using System;
    using System.Linq;
    using BRIRIBEX.Model.Enum;
    using BTSTypes;
    using global::TransmittalLib.Helpers;
    using ProjectWise;
    using WSGSharp;
    using Project = BTSTypes.Project;
    using ProjectWiseUri = ProjectWise.PackageId;
    using Properties = ProjectWise.Deliverables.Management.Client.Managed.Properties;

    public partial class TransmittalLibrary
    {
        public TransmittalTypes.PWTransmittal GetProjectAndTransmittalInfoByUri(
            int projectId,
            ProjectWiseUri transmittalUri,
            out TransmittalTypes.PWProjectInfo projectInfo,
            out Guid projectGuid,
            out TransmittalTypes.ValidationParameter[] validationParameters,
            bool isTemplate)
        {
            projectInfo = null;
            validationParameters = ProjectInfoTranslator.GetValidationParameters();
            var datasource = Datasource.CreateFromActive();
            var projectWiseProjectId = datasource.Projects.MakeFromLocalId(projectId);
            projectGuid = projectWiseProjectId.PersistentId;
            var bentleyConnectKey = GetExistingBCProjectId(datasource, projectWiseProjectId);
            // This only builds the request; its Response is read after the multipart call below.
            var packageRequest = GetPackage(WsgClient, transmittalUri);

            // The filter matches on the connect key, so at most one project is expected, and the
            // projection pulls in each nested collection and account email that is read further
            // down.
            var projectRequest = WsgClient.Projects.GetAllRequest(
                bentleyConnectKey,
                (Project x) => new
                {
                    x,
                    Attributes = x.Attributes,
                    NumberingSettings = x.NumberingSettings,
                    NotificationSettings = x.NotificationSettings,
                    CoverLetterTemplates = x.CoverLetterTemplates.Select(p => new { p, p.File }),
                    Purposes = x.Purposes.Select(p => new { p, p.Responses }),
                    ProjectManager = new { Account = new { x.ProjectManager.Account.Email } },
                    DocumentController = new { Account = new { x.DocumentController.Account.Email } },
                    Participants = x.ProjectParticipants.Select(pp => new { pp, pp.Account }),
                    PackageItemAttributeTemplatesSets = x.PackageItemAttributeTemplatesSets.Select(
                        s => new
                        {
                            s,
                            ItemAttributeTemplates =
                                s.ItemAttributeTemplates.Select(a => new { a, a.Attributes })
                        }),
                    CurrentDxMatrix = new
                    {
                        x.CurrentDxMatrix,
                        x.CurrentDxMatrix.Rows,
                        x.CurrentDxMatrix.File.Name
                    }
                },
                x => x.BentleyConnectKey == bentleyConnectKey);
            var projectRecipientsRequest = GetOutgoingPackageRecipientsRequest(
                WsgClient,
                transmittalUri);

            // All three requests go out in one call, and none of their Response values may be read
            // before it.
            WsgClient.ExecuteMultipartRequest(
                new ICrudRequestMessage[] { packageRequest, projectRequest, projectRecipientsRequest });

            var transmittalInProjectWise = packageRequest.Response;

            if (transmittalInProjectWise == null)
            {
                throw new Exception(Properties.Resources.ErrorPackageNotFound);
            }

            // SingleOrDefault throws if more than one project matches the key, and gives null if
            // none does.
            var project = projectRequest.Response.SingleOrDefault();

            if (project == null)
            {
                throw new Exception(Properties.Resources.ErrorProjectNotFound);
            }

            projectInfo = ProjectInfoTranslator.ReadProjectInfo(
                project,
                this.CurrentUser,
                projectWiseProjectId);

            // Called with the ids gathered above once the project info has been read.
            this.AddMissingAttributes(
                datasource,
                bentleyConnectKey,
                projectInfo.ProjectWiseUri,
                project.Id,
                projectInfo.LinkedProjectID,
                projectWiseProjectId);

            var recipients = projectRecipientsRequest.Response;

            // The fetched recipients are attached to the package before it is converted by From.
            transmittalInProjectWise.PackageRecipients = recipients.ToArray();

            var transmittal = TransmittalTypes.PWTransmittal.From(
                bentleyConnectKey,
                transmittalInProjectWise);

            // Remapping is only checked when the project has a current matrix and the package
            // names a row.
            if (project.CurrentDxMatrix != null && transmittalInProjectWise.DxMatrixRow != null)
            {
                var currentFileId = transmittalInProjectWise.DxMatrixRow.Id;

                // An empty id counts as no row. A row is stale when no row of the current matrix
                // has its id; for example, a package row A against current rows B and C is stale.
                if (currentFileId != Guid.Empty && project.CurrentDxMatrix.Rows.All(x => x.Id != currentFileId))
                {
                    // By default the row is cleared and flagged as changed. The branches below may
                    // set it again.
                    transmittal.DxmRowId = Guid.Empty;
                    transmittal.IsDxMatrixChanged = true;
                    // The old row is fetched by id to learn its name. If it is not found, DxmRowId
                    // stays empty.
                    var oldDxMatrixRow = WsgClient.DxMatrixRows.Get(bentleyConnectKey, currentFileId);
                    if (oldDxMatrixRow != null)
                    {
                        // Templates and drafts being sent or published may be moved to a new row.
                        // Any other status keeps the old id and records the row name as not valid.
                        if (isTemplate || transmittalInProjectWise.IssueStatus == IssueStatus.SendingDraft || transmittalInProjectWise.IssueStatus == IssueStatus.PublishingDraft)
                        {
                            var dxMatrixRow = project.CurrentDxMatrix.Rows.FirstOrDefault(x => x.RowName == oldDxMatrixRow.RowName);
                            // A new row is used only if it has the same row name and the same
                            // purpose name as the package. Otherwise DxmRowId stays empty.
                            if (dxMatrixRow != null && dxMatrixRow.PurposeName == transmittalInProjectWise.PurposeName)
                            {
                                transmittal.DxmRowId = dxMatrixRow.Id;

                                //compare matrices
                                var newData = dxMatrixRow.GetParsedData();
                                var oldData = oldDxMatrixRow.GetParsedData();

                                // The rows count as identical when the max response period and
                                // both counts match. Each new attribute must equal the old one of
                                // the same type, and each new recipient the old one of the same id
                                // on the originator flag.
                                transmittal.IsNewDxMatrixRowIdentical = newData.MaxRespPeriod == oldData.MaxRespPeriod
                                    && newData.Attributes.Count == oldData.Attributes.Count
                                    && newData.Recipients.Count == oldData.Recipients.Count
                                    && newData.Attributes.All(x => oldData.Attributes.SingleOrDefault(y => x.Type == y.Type)?.Value == x.Value)
                                    && newData.Recipients.All(x => oldData.Recipients.SingleOrDefault(y => x.Id == y.Id)?.IsOriginator == x.IsOriginator);
                            }
                        }
                        else
                        {
                            transmittal.DxmRowId = currentFileId;
                            transmittal.NotValidDxMatrixRowName = oldDxMatrixRow.RowName;
                        }
                    }
                }
            }

            transmittal.CurrentUserEmail = this.CurrentUser;

            // A purpose without an id is looked up among the project's purposes.
            if (Guid.Empty == transmittal.Purpose.Id)
            {
                transmittal.Purpose.Id = LoadOutgoingTransmittalPurposeId(project.Purposes, transmittal.Purpose);
            }

            MergeDraftWithProjectWise(datasource, transmittal);

            return transmittal;
        }
    }
}
