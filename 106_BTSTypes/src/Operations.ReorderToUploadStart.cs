/*
 * Sends ordered id lists and single commands to the server through `m_client.Create`, returning
 * whatever the request's `Response` carries. The reorder methods first replace missing parent
 * objects with placeholders whose ids are `Guid.Empty`. They do this because the selector passed
 * to `Create` reads nested ids such as `Purpose.Project.Id` from every entity. The `Guid`-only
 * reorder entry points wrap each id in a bare entity, call the matching entity overload, and map
 * the server's result back to ids. The remaining methods cover setting a DxM file, submitting a
 * cover letter, syncing attributes, unlocking a response, upgrading the service and the upload
 * handshake.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Net.Http;
using WSGSharp;

namespace BTSTypes
{
    public partial class Operations : IOperations
    {
        /// <summary>
        /// Fills a null `Purpose` first and a null `Purpose.Project` second. The second loop reads
        /// `entity.Purpose.Project`, so swapping the two would throw on entities with no purpose.
        /// `entities` is enumerated by both loops and by the request, so the entity objects are
        /// changed in place.
        /// </summary>
        public IEnumerable<ProjectPurposeResponse> Reorder(string repositoryId, IEnumerable<ProjectPurposeResponse> entities, string authenticationToken = null)
        {
            foreach (ProjectPurposeResponse entity in entities.Where((ProjectPurposeResponse entity) => entity.Purpose == null))
            {
                entity.Purpose = new ProjectPurpose { Id = Guid.Empty, Project = new Project { Id = Guid.Empty} };
            }
            foreach (ProjectPurposeResponse entity in entities.Where((ProjectPurposeResponse entity) => entity.Purpose.Project == null))
            {
                entity.Purpose.Project = new Project { Id = Guid.Empty};
            }
            // The selector sends, for each entity, only its `Id`, `Purpose.Id` and
            // `Purpose.Project.Id`; the reordered list comes back from
            // `Response.PackagePurposeResponses`.
            return m_client.Create(new SetPackagePurposeResponsesOrderRequest
            {
                PackagePurposeResponses = entities
            }, (SetPackagePurposeResponsesOrderRequest x) =>
                x.PackagePurposeResponses.Select((ProjectPurposeResponse s) => new {Id = s.Id, Purpose = new { Id = s.Purpose.Id, Project = new { Id = s.Purpose.Project.Id} } }), (SetPackagePurposeResponsesOrderRequest x) => x.Response.PackagePurposeResponses, repositoryId, authenticationToken, true).Response.PackagePurposeResponses;
        }

        /// <summary>
        /// For ids a and b, this sends purposes a and b, each with an empty project id, and returns
        /// the ids of the returned purposes in the order the server gives them.
        /// </summary>
        public IEnumerable<Guid> ReorderProjectPurposes(string repositoryId, IEnumerable<Guid> entities, string authenticationToken = null)
        {
            return Reorder(repositoryId, entities.Select((Guid x) => new ProjectPurpose { Id = x, Project = new Project { Id = Guid.Empty} }), authenticationToken).Select((ProjectPurpose x) => x.Id);
        }

        /// <summary>
        /// Same pattern for purpose templates, but there is only one parent level (`Project`) to
        /// fill before sending.
        /// </summary>
        public IEnumerable<ProjectPurpose> Reorder(string repositoryId, IEnumerable<ProjectPurpose> entities, string authenticationToken = null)
        {
            foreach (ProjectPurpose entity in entities.Where((ProjectPurpose entity) => entity.Project == null))
            {
                entity.Project = new Project { Id = Guid.Empty};
            }
            return m_client.Create(new SetPackagePurposeTemplatesOrderRequest
            {
                PackagePurposeTemplates = entities
            }, (SetPackagePurposeTemplatesOrderRequest x) =>
                x.PackagePurposeTemplates.Select((ProjectPurpose s) => new {Id = s.Id, Project = new { Id = s.Project.Id} }), (SetPackagePurposeTemplatesOrderRequest x) => x.Response.PackagePurposeTemplates, repositoryId, authenticationToken, true).Response.PackagePurposeTemplates;
        }

        /// <summary>
        /// `validate` defaults to false. The request's project id, file id and flag are sent, and
        /// the whole `Response` is returned.
        /// </summary>
        public SetDxMResponse SetDxM(string repositoryId, Guid projectId, Guid fileId, bool validate = false, string authenticationToken = null)
        {
            return m_client.Create(new SetDxMRequest
            {
                ProjectId = projectId,
                FileId = fileId,
                Validate = validate
            }, (SetDxMRequest x) => (object)new { ProjectId = x.ProjectId, FileId = x.FileId, Validate = x.Validate }, (SetDxMRequest x) => x.Response, repositoryId, authenticationToken, true).Response;
        }

        /// <summary>
        /// Wraps each id in a template whose set and project ids are `Guid.Empty`, reorders them,
        /// then projects the result back to ids.
        /// </summary>
        public IEnumerable<Guid> ReorderProjectSetItemAttributeTemplates(string repositoryId, IEnumerable<Guid> entities, string authenticationToken = null)
        {
            return Reorder(repositoryId, entities.Select((Guid x) => new ProjectSetItemAttributeTemplate { Id = x, PackageItemAttributeTemplatesSet = new ProjectPackageItemAttributeTemplatesSet { Id = Guid.Empty, Project = new Project { Id = Guid.Empty} } }), authenticationToken).Select((ProjectSetItemAttributeTemplate x) => x.Id);
        }

        /// <summary>
        /// Fills a null template set before a null set project, since the second loop dereferences
        /// the set; the selector then sends the `Id`, set id and project id of each entity.
        /// </summary>
        public IEnumerable<ProjectSetItemAttributeTemplate> Reorder(string repositoryId, IEnumerable<ProjectSetItemAttributeTemplate> entities, string authenticationToken = null)
        {
            foreach (ProjectSetItemAttributeTemplate entity in entities.Where((ProjectSetItemAttributeTemplate entity) => entity.PackageItemAttributeTemplatesSet == null))
            {
                entity.PackageItemAttributeTemplatesSet = new ProjectPackageItemAttributeTemplatesSet { Id = Guid.Empty, Project = new Project { Id = Guid.Empty} };
            }
            foreach (ProjectSetItemAttributeTemplate entity in entities.Where((ProjectSetItemAttributeTemplate entity) => entity.PackageItemAttributeTemplatesSet.Project == null))
            {
                entity.PackageItemAttributeTemplatesSet.Project = new Project { Id = Guid.Empty};
            }
            return m_client.Create(new SetProjectSetItemAttributeTemplatesOrderRequest
            {
                PackageItemAttributeTemplates = entities
            }, (SetProjectSetItemAttributeTemplatesOrderRequest x) =>
                x.PackageItemAttributeTemplates.Select((ProjectSetItemAttributeTemplate s) => new {Id = s.Id, PackageItemAttributeTemplatesSet = new { Id = s.PackageItemAttributeTemplatesSet.Id, Project = new { Id = s.PackageItemAttributeTemplatesSet.Project.Id} } }), (SetProjectSetItemAttributeTemplatesOrderRequest x) => x.Response.PackageItemAttributeTemplates, repositoryId, authenticationToken, true).Response.PackageItemAttributeTemplates;
        }

        /// <summary>
        /// Materializes the wrappers with `ToList` so one list is sent and read. It reuses the
        /// attribute-template order request but fills `SubtypeAttributeTemplates`, leaving the set
        /// and subtype ids at their defaults, and returns the server's `SubtypeAttributeTemplates`.
        /// </summary>
        public IEnumerable<PackageSubtypeTemplate> ReorderSubtypeAttributeTemplates(string repositoryId, ICollection<Guid> entities, string authenticationToken = null)
        {
            var req = entities.Select(x =>
            new PackageSubtypeTemplate {
                Id = x,
                PackageSubtypeTemplatesSet = new PackageSubtypeTemplatesSet { 
                    PackageSubtype = new PackageSubtype()
                }
            }).ToList();

            return m_client.Create(new SetProjectSetItemAttributeTemplatesOrderRequest {
                SubtypeAttributeTemplates =req
            }, (SetProjectSetItemAttributeTemplatesOrderRequest x) =>
                x.SubtypeAttributeTemplates.Select((PackageSubtypeTemplate s) => new {Id = s.Id, PackageSubtypeTemplatesSet = new { Id = s.PackageSubtypeTemplatesSet.Id, PackageSubtype = new { Id = s.PackageSubtypeTemplatesSet.PackageSubtype.Id, ProjectId = s.PackageSubtypeTemplatesSet.PackageSubtype.ProjectId } } }), (SetProjectSetItemAttributeTemplatesOrderRequest x) => x.Response.SubtypeAttributeTemplates, repositoryId, authenticationToken, true).Response.SubtypeAttributeTemplates;
        }

        /// <summary>
        /// Reports a cover-letter result for a package. The task id and error fields default to
        /// null, and the reply is discarded.
        /// </summary>
        public void SubmitCoverLetter(string repositoryId, Guid packageId, bool success, string blobUri, Guid? taskId = null, string logErrorId = null, string errorMessage = null, string authenticationToken = null)
        {
            m_client.Create(new SubmitCoverLetterOperation
            {
                Package = new OutgoingPackage { Id = packageId },
                Success = success,
                BlobUri = blobUri,
                TaskId = taskId,
                LogErrorId = logErrorId,
                ErrorMessage = errorMessage
            }, (SubmitCoverLetterOperation x) => new { Id = x.Package.Id, Success = x.Success, BlobUri = x.BlobUri, TaskId = x.TaskId, LogErrorId = x.LogErrorId, ErrorMessage = x.ErrorMessage }, (SubmitCoverLetterOperation x) => x.Package.Id, repositoryId, authenticationToken, true);
        }


        /// <summary>
        /// Uses the overload without selectors and passes `projectId.ToString()` in the repository
        /// id position.
        /// </summary>
        public void SyncPWProjectAttributes(ICollection<BTSTypes.PWAttributeTypes.PWAttribute> attributes, Guid projectId, string authenticationToken = null)
        {
            m_client.Create(new SyncPWProjectAttributesRequest()
            {
                ProjectId = projectId,
                Attributes = attributes,
            }, projectId.ToString(), authenticationToken, true);
        }

        /// <summary>
        /// Builds a new `OutgoingPackageItemResponse` that copies only `ResponseType` from the
        /// server reply; its `Id` and other fields keep their default values.
        /// </summary>
        public OutgoingPackageItemResponse UnlockResponse(string repositoryId, Guid packageId, Guid responseId, string authenticationToken = null)
        {
            var unlockResponsesOperation = new UnlockResponsesOperation { Package = new OutgoingPackage { Id = packageId }, TargetResponse = new OutgoingPackageItemResponse { Id = responseId } };
            var basePackageResponse = m_client.Create(unlockResponsesOperation, (UnlockResponsesOperation x) => new { x.Package, x.TargetResponse }, (UnlockResponsesOperation x) => new { x.Response.ResponseType }, repositoryId, authenticationToken, true).Response;
            return new OutgoingPackageItemResponse
            {
                ResponseType = basePackageResponse.ResponseType
            };
        }

        /// <summary>
        /// Passes null as the repository id, and the selectors wrap the whole request and its
        /// `Response`.
        /// </summary>
        public UpgradeServiceResponse UpgradeService(UpgradeServiceRequest request, string authenticationToken = null)
        {
            return m_client.Create(request, (UpgradeServiceRequest x) => new {x}, (UpgradeServiceRequest x) => new { x.Response }, null, authenticationToken, true).Response;
        }

        /// <summary>
        /// Created on first access and cached in `m_uploadEnd`, so later calls reuse the same
        /// instance.
        /// </summary>
        public IUploadEndOperationClass UploadEndOperation => m_uploadEnd ?? (m_uploadEnd = new UploadEndOperationClass(m_client));

        /// <summary>
        /// Materializes the upload. Uploads are complete after this method has completed.
        /// </summary>
        /// <param name="uploadTransactionId">The value returned from UploadStart</param>
        /// <param name="fileName">Name of the file.</param>
        public File UploadEnd(string repositoryId, string uploadTransactionId, string fileName, string authenticationToken = null)
        {
            // Sends a one-item batch, then picks the result whose `UploadTransactionId` matches.
            // `Single` throws `InvalidOperationException` if no result matches or if more than one
            // does.
            return UploadEndOperation.Execute(repositoryId, new[] { new UploadEndOperationClass.UploadEndIn { FileName = fileName, UploadTransactionId = uploadTransactionId } }, authenticationToken: authenticationToken).Single(x => x.UploadTransactionId == uploadTransactionId).File;
        }

        /// <summary>
        /// Delegates to the three-argument overload with null as its second argument.
        /// </summary>
        public UploadStartOut UploadStart(string repositoryId, string authenticationToken = null)
        {
            return UploadStart(repositoryId, null, authenticationToken);
        }
    }
}
