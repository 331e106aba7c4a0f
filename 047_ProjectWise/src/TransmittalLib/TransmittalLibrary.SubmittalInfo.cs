/*
 * Loads a transmittal package and its project from the web service for one ProjectWise project,
 * and returns them as local transmittal and project-info objects. The method first resolves the
 * local project id in the active datasource to a persistent GUID and its stored connect key. It
 * then builds three requests (the package, the package's incoming recipients, and the project with
 * its related data) and sends them in a single multipart call. It checks the responses, translates
 * the project into project info, adds missing attributes, converts the package into a transmittal
 * and merges it with draft data before returning it.
 */
using BRIRIBEX.Model.Enum;
using BTSTypes ;
using System;
using System.Linq;
using ProjectWise;
using ProjectWise.Server.Interfaces;
using System.Threading.Tasks;
using System.Linq.Expressions;
using System.Xml.Serialization;
using ErrorCode = BRIRIBEX.Model.Enum.ErrorCode;
using System.Xml.Linq;
using TransmittalLib.Helpers;
using Task = BTSTypes.Task;
using TransmittalAttribute = System.Attribute;
using System.IO;
using TransmittalLib;
using System.Net.Http;
using System.Data;
using WSGSharp.Extensions;
using WSGSharp;
using System.Net.Http.Headers;
using Microsoft.WindowsAzure.Storage.Blob;
using WSGSharp.Exceptions;
using Microsoft.WindowsAzure.Storage;
using Properties = ProjectWise.Deliverables.Management.Client.Managed.Properties;

namespace TransmittalLib
{
    /// <summary>
    /// With this use cases can be implemented.
    /// It represent application/.../Bussiness Objects part in Clean Architecture
    /// </summary>
    public partial class TransmittalLibrary
    {
        /// <summary>
        /// Throws if the package or the project is not found. validationParameters is filled before
        /// any lookup and does not depend on the project or package. isTemplate only changes how
        /// much project data is requested.
        /// </summary>
        public TransmittalTypes.PWTransmittal GetProjectAndSubmittalInfoByUri(int projectId, PackageId transmittalUri
            , out TransmittalTypes.PWProjectInfo projectInfo, out Guid projectGuid
            , out TransmittalTypes.ValidationParameter[] validationParameters, bool isTemplate)
        {
            projectInfo = null;
            validationParameters = ProjectInfoTranslator.GetValidationParameters();

            // The local project id and the datasource both come from the currently active
            // datasource. They are used again later for attribute and draft handling.
            Datasource ds = Datasource.CreateFromActive();
            ProjectId pid = ds.Projects.MakeFromLocalId(projectId);
            projectGuid = pid.PersistentId;

            // The same key is passed to the request and used in its filter, so the project query
            // matches only that connect project.
            string bentleyConnectKey = GetExistingBCProjectId(ds, pid);
            var submittalPackageData = GetSubmittalPackage(WsgClient, transmittalUri);
            // The two branches differ only in that the template branch also expands
            // CurrentDxMatrix with its rows and file name.
            var projectData = !isTemplate
                ? WsgClient.Projects.GetAllRequest(bentleyConnectKey
                    , x => new    //this explicit anonymous class is required to return correct metadata for the ProjectPackageItemAttributeTemplatesSets
                    {
                        x,
                        x.Attributes,
                        CoverLetterTemplates = x.CoverLetterTemplates.Select(p => new { p, p.File }),
                        x.NumberingSettings,
                        x.NotificationSettings,
                        Purposes = x.Purposes.Select(p => new { p, p.Responses }),
                        ProjectManager = new { Account = new { x.ProjectManager.Account.Email } },
                        DocumentController = new { Account = new { x.DocumentController.Account.Email } },
                        Participants = x.ProjectParticipants.Select(pp => new { pp, pp.Account }),
                        PackageItemAttributeTemplatesSets = x.PackageItemAttributeTemplatesSets.Select(s => new { s, ItemAttributeTemplates = s.ItemAttributeTemplates.Select(a => new { a, a.Attributes }) })
                    }
                    , x => x.BentleyConnectKey == bentleyConnectKey
                    , 0, 0
                        )
                : WsgClient.Projects.GetAllRequest(bentleyConnectKey
                    , x => new    //this explicit anonymous class is required to return correct metadata for the ProjectPackageItemAttributeTemplatesSets
                    {
                        x,
                        x.Attributes,
                        CoverLetterTemplates = x.CoverLetterTemplates.Select(p => new { p, p.File }),
                        x.NumberingSettings,
                        x.NotificationSettings,
                        Purposes = x.Purposes.Select(p => new { p, p.Responses }),
                        ProjectManager = new { Account = new { x.ProjectManager.Account.Email } },
                        DocumentController = new { Account = new { x.DocumentController.Account.Email } },
                        Participants = x.ProjectParticipants.Select(pp => new { pp, pp.Account }),
                        PackageItemAttributeTemplatesSets = x.PackageItemAttributeTemplatesSets.Select(s => new { s, ItemAttributeTemplates = s.ItemAttributeTemplates.Select(a => new { a, a.Attributes }) }),
                        CurrentDxMatrix = new { x.CurrentDxMatrix, x.CurrentDxMatrix.Rows, x.CurrentDxMatrix.File.Name }
                    }
                    , x => x.BentleyConnectKey == bentleyConnectKey
                    , 0, 0
                        );

            var recipientsData = GetIncomingPackageRecipientsRequest(WsgClient, transmittalUri);
            // None of the three requests is read before this one call. Each Response property is
            // read only after it returns.
            WsgClient.ExecuteMultipartRequest(new ICrudRequestMessage[] {
                submittalPackageData,
                recipientsData,
                projectData
                }, null);

            var submittalPackage = submittalPackageData.Response;
            // A null package response stops the method with the resource message before project
            // data is translated.
            if (submittalPackage == null) throw new Exception(Properties.Resources.ErrorPackageNotFound);

            // SingleOrDefault gives null when no project matches the key, which is rejected here.
            // It throws if the filter matches more than one project.
            var project = projectData.Response.SingleOrDefault();
            if (project == null) throw new Exception(Properties.Resources.ErrorProjectNotFound);

            var recipients = recipientsData.Response;
            // Recipients are attached only when the recipients request returned data. Otherwise
            // the package keeps its own Recipients value.
            if (recipients != null) submittalPackage.Recipients = recipients.ToArray();

            projectInfo = ProjectInfoTranslator.ReadProjectInfo(project, CurrentUser, pid, null);
            // This call needs the ProjectWiseUri and LinkedProjectID produced by the line above,
            // so it must stay after the translation.
            AddMissingAttributes(ds, bentleyConnectKey, projectInfo.ProjectWiseUri, project.Id, projectInfo.LinkedProjectID, pid);

            var pwt = TransmittalTypes.PWTransmittal.From(bentleyConnectKey, submittalPackage);
            // Set after From builds the transmittal, so the email is present before the draft
            // merge runs.
            pwt.CurrentUserEmail = CurrentUser;

            // The merge runs last, on the fully built transmittal, and that same instance is
            // returned.
            MergeDraftWithProjectWise(ds, pwt);

            return pwt;
        }
    }
}
