/*
 * Loads an RFI package and its owning project's details for a transmittal. Submittal requests go
 * to a separate routine. Otherwise the local project id is mapped to its persistent GUID, the RFI
 * fetch and an expanded project query are sent together as one multipart request, and both results
 * are combined into the returned RFI.
 */
using System;
using System.IO;
using System.Linq;
using BTSTypes;
using DispatcherDataAPICallObjects;
using WSGSharp;
using ProjectWise;
using ProjectWise.Managed.API;
using TransmittalSrv;
using TransmittalLib.Helpers;
using ProjectWise.Deliverables.Management.Client.Managed;

namespace TransmittalLib
{
	public partial class TransmittalLibrary
	{
		public TransmittalTypes.PWRFI GetProjectAndRFIInfoByUri(bool isSubmittal, int projectId, PackageId RFIUri, out TransmittalTypes.PWProjectInfo projectInfo, out Guid projectGuid, out TransmittalTypes.ValidationParameter[] validationParameters)
		{
			if (isSubmittal)
			{
				return GetProjectAndSubmittalRFIInfoByUri(projectId, RFIUri, out projectInfo, out projectGuid, out validationParameters);
			}
			// The non-submittal path always returns validation parameters from the translator,
			// whatever the lookups find.
			projectInfo = null;
			validationParameters = ProjectInfoTranslator.GetValidationParameters();

			var ds = Datasource.CreateFromActive();
			var projId = ds.Projects.MakeFromLocalId(projectId);
			projectGuid = projId.PersistentId;

			var projExistingBcidTask = GetExistingBCProjectId(ds, projId);
			var rfiTask = GetRFIPackage(WsgClient, RFIUri);
			// Only builds the query here; it pulls the project plus its settings, templates,
			// purposes, participants and attribute template sets, filtered by the connect key from
			// GetExistingBCProjectId.
			var projByIdTask = WsgClient.Projects.GetAllRequest(projExistingBcidTask, x => new
			{
				x,
				x.Attributes,
				x.NumberingSettings,
				x.NotificationSettings,
				CoverLetterTemplates = x.CoverLetterTemplates.Select(p => new { p, p.File }),
				Purposes = x.Purposes.Select(p => new { p, p.Responses }),
				ProjectManager = new { Account = new { x.ProjectManager.Account.Email } },
				DocumentController = new { Account = new { x.DocumentController.Account.Email } },
				Participants = x.ProjectParticipants.Select(pp => new { pp, pp.Account }),
				PackageItemAttributeTemplatesSets = x.PackageItemAttributeTemplatesSets.Select(s => new { s, ItemAttributeTemplates = s.ItemAttributeTemplates.Select(a => new { a, a.Attributes }) })
			}, x => x.BentleyConnectKey == GetExistingBCProjectId(ds, projId));
			// Both requests run in this single call, so neither Response may be read before it.
			WsgClient.ExecuteMultipartRequest(new ICrudRequestMessage[] { rfiTask, projByIdTask });
			var pckInfo = rfiTask.Response;
			if (pckInfo == null)
				throw new Exception(Properties.Resources.ErrorPackageNotFound);
			// SingleOrDefault throws if more than one project matches; no match reaches the error
			// below.
			var completeProject = projByIdTask.Response.SingleOrDefault();
			if (completeProject == null)
				throw new Exception(Properties.Resources.ErrorProjectNotFound);
			projectInfo = ProjectInfoTranslator.ReadProjectInfo(completeProject, CurrentUser, projId);
			AddMissingAttributes(ds, projExistingBcidTask, projectInfo.ProjectWiseUri, completeProject.Id, projectInfo.LinkedProjectID, projId);
			// The RFI is built from the existing-id task and the fetched package, after project
			// attributes are completed.
			var val = TransmittalTypes.PWRFI.From(projExistingBcidTask, pckInfo);

			val.CurrentUserEmail = CurrentUser;
			return val;
		}
	}
}
