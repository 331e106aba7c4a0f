/*
 * Wraps a set of remote calls as synchronous methods on the shared client m_client. Each method
 * fills a request object from its arguments and hands it to Create together with two lambdas, one
 * choosing request members and one choosing response members. It then reads the result from the
 * Response property of the object Create returns. Most calls also pass a repository id and an
 * optional authentication token, though several pass no repository id at all. The
 * organization-wide related-items methods form a start, finish and poll sequence: Start yields a
 * task id that Finish and the async method reuse until a reply no longer carries one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using Newtonsoft.Json;
using WSGSharp;
using BRIRIBEX.Model.Enum;
using SupplyChain.Authentication;

namespace BTSTypes
{
  public partial class Operations : IOperations
  {
    /// <summary>
    /// Built on first read and kept in the backing field, so later reads return the same instance
    /// bound to m_client; the ?? assignment only runs while the field is still null.
    /// </summary>
    public IGetPossibleAnswerReviewersOperationClass GetPossibleAnswerReviewersOperation {
      get { return this.m_getPossibleAnswerReviewersOperationClass ?? (this.m_getPossibleAnswerReviewersOperationClass = new GetPossibleAnswerReviewersOperationClass(this.m_client)); }
    }
    /// <summary>
    /// Same lazy pattern as the reviewers helper: one instance per Operations object, created from
    /// m_client on first access and reused afterwards.
    /// </summary>
    public IGetPossibleIncomingPackageRecipientsDelegatesOperationClass GetPossibleIncomingPackageRecipientsDelegatesOperation {
      get { return this.m_getPossibleIncomingPackageRecipientsDelegatesOperationClass ?? (this.m_getPossibleIncomingPackageRecipientsDelegatesOperationClass = new GetPossibleIncomingPackageRecipientsDelegatesOperationClass(this.m_client)); }
    }

    // CALL Operation: Operations/GetIncomingPackageList (GetIncomingPackageListOperation)
    public GetIncomingPackageListResponse GetIncomingPackageList(
      string projectRepositoryId,
      IEnumerable<Guid> incomingPackagesIds,
      PackageType? listFilterType = null,
      PackageStateFilterType packageStateFilter = PackageStateFilterType.NotArchived,
      string authenticationToken = null)
    {
      // The repository id goes into the request's key field as well as being passed to Create
      // below. When incomingPackagesIds is null, the ?. leaves the id list null instead of
      // throwing. Otherwise each Guid is wrapped in its own GuidBox, so three ids yield a
      // three-element list.
      var request = new GetIncomingPackageListRequest
      {
        ProjectBentleyConnectKey = projectRepositoryId,
        IncomingPackagesIds = incomingPackagesIds?.Select(x => new GetIncomingPackageListRequest.GuidBox { Guid = x }).ToList(),
        ListFilterType = listFilterType,
        PackageStateFilter = packageStateFilter,
      };

      // The first lambda names the four request members and the second names the response's
      // Packages and ProjectInfo. The whole response object is returned rather than one of its
      // members.
      return this.m_client.Create(request, x => new { x.ProjectBentleyConnectKey, x.IncomingPackagesIds, x.ListFilterType, x.PackageStateFilter }, x => new { x.Response.Packages, x.Response.ProjectInfo }, projectRepositoryId, authenticationToken).Response;
    }

    public GetIncomingPackageListV2Response GetIncomingPackageListV2(string projectRepositoryId, PackageFilter filter, SortingColumn sort, SortingDirection direction, int? skip)
    {
      // Unlike the first list call, this version takes no authentication token and no id list;
      // skip is nullable and passed through as given.
      var request = new GetIncomingPackageListV2Request { Filter = filter, Sort = sort, Direction = direction, Skip = skip };
      // HasMoreResults is selected together with ListItems and ProjectInfo. The repository id
      // travels only as the Create argument, not inside the request.
      return this.m_client.Create(request, x => new { x.Filter, x.Sort, x.Direction, x.Skip }, x => new { x.Response.ListItems, x.Response.ProjectInfo, x.Response.HasMoreResults }, projectRepositoryId).Response;
    }

    public GetIncomingPackageResponseV2 GetIncomingPackageV2(string projectRepositoryId, Guid incomingPackageId, string authenticationToken = null)
    {
      {
        // The id is supplied through the request's constructor rather than an initializer, and it
        // is the only request member selected.
        var request = new GetIncomingPackageRequestV2(incomingPackageId: incomingPackageId);
        return this.m_client.Create(request, x => new { x.IncomingPackageId }, x => new { x.Response.Package, x.Response.Project }, projectRepositoryId, authenticationToken).Response;
      }
    }

    // CALL Operation: Operations/GetLinkCreatorId (GetLinkCreatorIdOperation)
    public GetLinkCreatorIdResponse GetLinkCreatorId(string projectId, Guid inviteId, string authenticationToken = null)
    {
      // No repository id is passed to Create; the project id travels only inside the request.
      var request = new GetLinkCreatorIdRequest { ProjectId = projectId, InviteId = inviteId, };

      // Selects the whole request through new { x } and the whole Response, rather than naming
      // members as most calls in this class do.
      return m_client.Create(request, x => new { x },
          x => new { x.Response },
          authenticationToken: authenticationToken).Response;
    }
    // CALL Operation: Operations/GetLinkedProjectsInfo (GetLinkedProjectsInfoOperation)
    public ICollection<LinkedProjectInfo> GetLinkedProjectsInfo(string repositoryId, string authenticationToken = null)
    {
      // The request carries no fields, so the repository id passed to Create is the only input
      // besides the token.
      var request = new GetLinkedProjectsInfoRequest();

      // A null request selector is passed since there are no request members to pick. The caller
      // receives only the LinkedProjectsInfo collection.
      return m_client.Create(request, null, x => x.Response, repositoryId: repositoryId, authenticationToken: authenticationToken).Response.LinkedProjectsInfo;
    }
    // CALL Operation: Operations/GetOrCreateProjectByBcKey (GetOrCreateProjectByBcKeyOperation)
    public Project GetOrCreateProjectByBcKey(Guid key, Guid? hostProjectKey = null, string authenticationToken = null)
    {
      // HostKey stays null when hostProjectKey is omitted. No repository id is passed, so the
      // project is addressed by its key alone.
      var request = new GetOrCreateProjectByBcKeyOperationRequest { Key = key, HostKey = hostProjectKey, };

      // Returns the Project member of the response, not the response object.
      return m_client.Create(request, x => new { x.Key, x.HostKey },
          x => x.Response.Project,
          authenticationToken: authenticationToken).Response.Project;
    }
    // CALL Operation: Operations/GetOutgoingPackage (GetOutgoingPackageOperation)
    public GetOutgoingPackageResponse GetOutgoingPackage(string projectRepositoryId, Guid outgoingPackageId, string authenticationToken = null)
    {
      // The package id goes in through the constructor and is the only request member selected.
      var request = new GetOutgoingPackageRequest(outgoingPackageId: outgoingPackageId);

      // Package and Project are selected from the response, and the whole response is returned.
      return this.m_client.Create(request, x => new { x.OutgoingPackageId },
          x => new { x.Response.Package, x.Response.Project },
          projectRepositoryId,
          authenticationToken: authenticationToken).Response;
    }
    // CALL Operation: Operations/GetOutgoingPackageList (GetOutgoingPackageListOperation)
    public GetOutgoingPackageListResponse GetOutgoingPackageList(
      string projectRepositoryId,
      IEnumerable<Guid> outgoingPackagesIds,
      PackageType? listFilterType = null,
      PackageStateFilterType packageStateFilter = PackageStateFilterType.NotArchived,
      string authenticationToken = null)
    {
      // Mirrors the incoming list request: the repository id is also set as the key field, a null
      // id sequence stays null, and each Guid gets its own GuidBox.
      var request = new GetOutgoingPackageListRequest
      {
        ProjectBentleyConnectKey = projectRepositoryId,
        OutgoingPackagesIds = outgoingPackagesIds?.Select(x => new GetOutgoingPackageListRequest.GuidBox { Guid = x }).ToList(),
        ListFilterType = listFilterType,
        PackageStateFilter = packageStateFilter,
      };

      // Same member selection as the incoming list call, with OutgoingPackagesIds in place of the
      // incoming ids; the whole response is returned.
      return this.m_client.Create(request, x => new { x.ProjectBentleyConnectKey, x.OutgoingPackagesIds, x.ListFilterType, x.PackageStateFilter }, x => new { x.Response.Packages, x.Response.ProjectInfo }, projectRepositoryId, authenticationToken).Response;
    }

    // CALL Operation: Operations/GetPackageAudit (GetPackageAuditOperation)
    public IEnumerable<PackageAuditRecord> GetPackageAudit(string repositoryId, Guid packageId, string authenticationToken = null)
    {
      // Only the package id is set; the repository id is given to Create separately.
      var request = new GetPackageAuditRequest
      {
        PackageId = packageId,
      };

      // The request selector returns the single PackageId value rather than an anonymous object.
      // The caller gets the Records sequence.
      return m_client.Create(request, x => x.PackageId, x => x.Response.Records, repositoryId: repositoryId, authenticationToken: authenticationToken).Response.Records;
    }
    // CALL Operation: Operations/GetPackageContentsFile (GetPackageContentsFileOperation)
    public File GetPackageContentsFile(string repositoryId, Guid packageId, bool isIncoming, string authenticationToken = null)
    {
      // Create returns an object of the request type whose Response carries the reply, so the
      // variable named request here holds the result. IsIncoming is sent as given alongside the
      // package id.
      var request = this.m_client.Create(
          new GetPackageContentsFileRequest
          {
            PackageId = packageId,
            IsIncoming = isIncoming
          },
          x => new { x.PackageId, x.IsIncoming },
          x => x.Response.ContentsFile,
          repositoryId: repositoryId,
          authenticationToken: authenticationToken);

      // When no response came back, the method yields null instead of dereferencing it.
      if (request.Response != null)
        return request.Response.ContentsFile;
      return null;
    }

    // CALL Operation: Operations/GetPackagePdfDocuments (GetPackagePdfDocumentsOperation)
    public IReadOnlyCollection<GetPackagePdfDocumentsResponse.PdfDocument> GetPackagePdfDocuments(string repositoryId, Guid projectId, string containerId, string itemId, string authenticationToken = null)
    {
      // Only the container and item ids go into the request; the repository id is passed to
      // Create.
      var request = new GetPackagePdfDocumentsRequest
      {
        ContainerId = containerId,
        ItemId = itemId
      };

      // The selector exposes ItemId under the name Id. The caller gets only the
      // PackagePdfDocuments collection.
      return m_client.Create(
              request,
              x => new { x.ContainerId, Id = x.ItemId },
              x => new { x.Response.PackagePdfDocuments },
              repositoryId: repositoryId,
              authenticationToken: authenticationToken)
          .Response.PackagePdfDocuments;
    }
    // CALL Operation: Operations/GetPackageResponsesFile (GetPackageResponsesFileOperation)
    public GetPackageResponsesFileResponse GetPackageResponsesFile(string repositoryId, Guid packageId, string authenticationToken = null)
    {
      // Only the package id is set; the repository id goes to Create.
      var request = new GetPackageResponsesFileRequest
      {
        PackageId = packageId,
      };

      // Both DownloadUrl and ResponsesFile are selected, and the full response is returned so the
      // caller can read either.
      return m_client.Create(request, x => x.PackageId,
          x => new { x.Response.DownloadUrl, x.Response.ResponsesFile },
          repositoryId: repositoryId,
          authenticationToken: authenticationToken).Response;
    }
    // CALL Operation: Operations/GetParticipants (GetParticipantsOperation)
    public IEnumerable<ParticipantInfo> GetExternalParticipants(string repositoryId, Guid projectId, Guid projectLinkId, string authenticationToken = null)
    {
      // Project and ProjectLink are built holding only their Id; this overload names a project
      // link as well as the project.
      var request = new GetParticipantsRequest
      {
        Project = new Project { Id = projectId },
        ProjectLink = new ProjectLink { Id = projectLinkId },
      };
      // Both members are selected, and the caller receives the Participants sequence rather than
      // the response.
      return m_client.Create(request, x => new { x.Project, x.ProjectLink },
          x => x.Response.Participants,
          repositoryId,
          authenticationToken: authenticationToken).Response.Participants;
    }

    // CALL Operation: Operations/GetParticipants (GetParticipantsOperation)
    public IEnumerable<ParticipantInfo> GetExternalParticipants(string repositoryId, Guid projectId, string authenticationToken = null)
    {
      // Overload without a project link: ProjectLink is left unset and is not part of the request
      // selection.
      var request = new GetParticipantsRequest
      {
        Project = new Project { Id = projectId },
      };
      return m_client.Create(request, x => new { x.Project },
          x => x.Response.Participants,
          repositoryId,
          authenticationToken: authenticationToken).Response.Participants;
    }
    // CALL Operation: Operations/GetPdfXfdf (GetPdfXfdfOperation)
    public GetPdfXfdfResponse GetPdfXfdf(string repositoryId, Guid projectId, string containerId, string itemId, string authenticationToken = null)
    {
      // As in the PDF documents call, only the container and item ids are set.
      var request = new GetPdfXfdfRequest
      {
        ContainerId = containerId,
        ItemId = itemId,
      };

      // ItemId is renamed to Id, as in the PDF documents call. The response selector lists
      // InitializationOptions and each of its four nested option groups, and the whole response is
      // returned.
      return m_client.Create(
              request,
              x => new { x.ContainerId, Id = x.ItemId },
              x => new { x.Response.PdfUri, x.Response.XfdfUri, x.Response.IsXfdfEmpty, x.Response.CanWriteXfdf, x.Response.InitializationOptions, x.Response.InitializationOptions.FormOptions, x.Response.InitializationOptions.IssueOptions, x.Response.InitializationOptions.ToolOptions, x.Response.InitializationOptions.UserPermissions },
              repositoryId: repositoryId,
              authenticationToken: authenticationToken)
          .Response;
    }
    // CALL Operation: Operations/GetPossibleAdditionalReviewers (GetPossibleAdditionalReviewersOperation)
    public ICollection<GetPossibleAdditionalReviewers_ParticipantInfo> GetPossibleAdditionalReviewers(string repositoryId, IEnumerable<Guid> incomingPageItemResponseIds, string authenticationToken = null)
    {
      // Each id is wrapped in an IncomingPackageItemResponse holding only that Id. A null sequence
      // makes Select throw ArgumentNullException before any call is made.
      var request = new GetPossibleAdditionalReviewersRequest { ItemResponses = incomingPageItemResponseIds.Select(x => new IncomingPackageItemResponse { Id = x }).ToList() };
      // Returns only the Participants collection from the response.
      return m_client.Create(request, x => new { x.ItemResponses },
          x => new { x.Response.Participants },
          repositoryId,
          authenticationToken: authenticationToken).Response.Participants;
    }

    // CALL Operation: Operations/GetPossibleAnswerAdvisors (GetPossibleAnswerAdvisorsOperation)
    public ICollection<GetPossibleAnswerAdvisors_ParticipantInfo> GetPossibleAnswerAdvisors(string repositoryId, Guid incomingRfiQuestionRecipientAnswerId, string authenticationToken = null)
    {
      // The answer id is wrapped in an IncomingRfiQuestionRecipientAnswer with only Id set.
      var request = new GetPossibleAnswerAdvisorsRequest { RecipientAnswer = new IncomingRfiQuestionRecipientAnswer { Id = incomingRfiQuestionRecipientAnswerId } };
      return m_client.Create(request, x => new { x.RecipientAnswer },
          x => new { x.Response.Participants },
          repositoryId,
          authenticationToken: authenticationToken).Response.Participants;
    }

    // CALL Operation: Operations/GetPossibleRecipients (GetPossibleRecipientsOperation)
    public IEnumerable<PersonInfo> GetPossibleRecipients(string repositoryId, Guid projectId, bool includeMyself = false, bool includeHidden = false, string pattern = null, string authenticationToken = null)
    {
      // Pattern may be null. The two flags stay false unless the caller sets them, and all four
      // values are sent as given.
      var request = new GetPossibleRecipientsRequest
      {
        Project = new Project { Id = projectId },
        Pattern = pattern,
        IncludeMyself = includeMyself,
        IncludeHidden = includeHidden,
      };
      // All four request members are selected; only Recipients is returned.
      return m_client.Create(request, x => new { x.Project, x.Pattern, x.IncludeMyself, x.IncludeHidden },
          x => x.Response.Recipients,
          repositoryId,
          authenticationToken: authenticationToken).Response.Recipients;
    }
    // CALL Operation: Operations/GetProjectByBcKey (GetProjectByBcKeyOperation)
    public GetProjectByBcKeyOut GetProjectByBcKey(Guid key, string authenticationToken = null)
    {
      // Only the key is set, and no repository id is passed to Create.
      var request = new GetProjectByBcKeyOperationRequest { Key = key, };

      // Project and ManagerEmail are the members selected from the response.
      var response = this.m_client.Create(request, x => x.Key,
          x => new { x.Response.Project, x.Response.ManagerEmail },
          authenticationToken: authenticationToken).Response;
      // A null response yields null; otherwise both members are copied into a new
      // GetProjectByBcKeyOut.
      if (response != null)
        return new GetProjectByBcKeyOut(project: response.Project, managerEmail: response.ManagerEmail);
      return null;
    }
    // CALL Operation: Operations/GetProjectLinkInviteData (GetProjectLinkInviteDataOperation)
    public GetProjectLinkInviteData_ProjectLinkData GetProjectLinkInviteData(string inviteKey, string authenticationToken = null)
    {
      {
        // The invite key is the sole input; neither a repository id nor a project is supplied.
        var request = new GetProjectLinkInviteDataRequest();
        request.InviteKey = inviteKey;
        // The object returned by Create replaces request, and its Response supplies
        // LinkInviteData.
        request = this.m_client.Create(request, x => new { x.InviteKey }, x => new { x.Response }, authenticationToken: authenticationToken);
        return request.Response.LinkInviteData;
      }
    }
    // CALL Operation: Operations/GetPwDocsResponseStatus (GetPwDocsResponseStatusOperation)
    public GetPwDocsResponseStatusResponse GetPwDocsResponseStatus(
      string repositoryId,
      Guid projectId,
      DateTime? fromDateTime,
      bool forced,
      string authenticationToken = null)
    {
      // fromDateTime may be null and is sent as FromTimeStamp. The project is wrapped with only
      // its Id, and forced is passed as given.
      var request = new GetPwDocsResponseStatusRequest { Project = new Project { Id = projectId }, FromTimeStamp = fromDateTime, Forced = forced };
      // The selector names both Response and its DocsResponseStatuses; the full response is
      // returned.
      return m_client.Create(
          request,
          x => new { x.Project, x.FromTimeStamp, x.Forced },
          x => new { x.Response, x.Response.DocsResponseStatuses },
          repositoryId,
          authenticationToken: authenticationToken).Response;
    }
    // CALL Operation: Operations/GetPWProjectAttributes (GetPWProjectAttributesOperation)
    public ICollection<PWAttributeTypes.PWAttribute> GetPWProjectAttributes(Guid projectId, string authenticationToken = null)
    {
      // Only the project id is placed in the request.
      var request = new GetPWProjectAttributesRequest
      {
        ProjectId = projectId
      };

      // The project id doubles as the repository id, formatted by Guid.ToString() in its default
      // 36-character hyphenated form.
      var response = m_client.Create(request, x => x.ProjectId,
              x => x.Response,
              repositoryId: projectId.ToString(),
              authenticationToken: authenticationToken)
          .Response;

      // Only the Attributes collection is handed back.
      return response.Attributes;
    }
    // CALL Operation: Operations/GetRelatedItemsInfo (GetRelatedItemsInfoOperation)
    public GetRelatedItemsInfoResponse GetRelatedItemsInfo(
      string repositoryId,
      string externalId,
      FileSourceType type,
      int? revision = null,
      string altExternalId = null,
      string authenticationToken = null)
    {
      // Revision and AltExternalId are optional and may be null.
      var request = new GetRelatedItemsInfoRequest
      {
        ExternalId = externalId,
        Type = type,
        Revision = revision,
        AltExternalId = altExternalId
      };

      // This repository-scoped version returns the response directly. The organization-wide
      // methods below build the same request without a repository id.
      return this.m_client.Create(
          request,
          x => new { x.ExternalId, x.Type, x.Revision, x.AltExternalId },
          x => x.Response,
          repositoryId,
          authenticationToken: authenticationToken).Response;
    }

    // CALL Operation: Operations/GetRelatedVersionedDocuments (GetRelatedVersionedDocumentsOperation)
    public IReadOnlyCollection<GetRelatedVersionedDocumentsResponse.RelatedVersionedDocument> GetRelatedVersionedDocuments(string repositoryId, Guid projectId, string containerId, string itemId, string authenticationToken = null)
    {
      var request = new GetRelatedVersionedDocumentsRequest
      {
        ContainerId = containerId,
        ItemId = itemId
      };

      return m_client.Create(
              request,
              x => new { x.ContainerId, Id = x.ItemId },
              x => new { x.Response.RelatedVersionedDocuments },
              repositoryId: repositoryId,
              authenticationToken: authenticationToken)
          .Response.RelatedVersionedDocuments;
    }
    // CALL Operation: Operations/GetRfiAnswerFile (GetRfiAnswerFileOperation)
    public File GetRfiAnswerFile(string repositoryId, Guid fileId, string authenticationToken = null)
    {
      // As with package contents, the returned object's Response holds the file.
      var request = this.m_client.Create(
          new GetRfiAnswerFileRequest
          {
            FileId = fileId
          },
          x => new { x.FileId },
          x => x.Response.File,
          repositoryId: repositoryId,
          authenticationToken: authenticationToken);

      // A null response yields null instead of a file.
      if (request.Response != null)
        return request.Response.File;
      return null;
    }

    // CALL Operation: Operations/GetRfiQuestionFile (GetRfiQuestionFileOperation)
    public File GetRfiQuestionFile(string repositoryId, Guid fileId, string authenticationToken = null)
    {
      // Same shape as the answer-file call, using the question-file request.
      var request = this.m_client.Create(
          new GetRfiQuestionFileRequest
          {
            FileId = fileId
          },
          x => new { x.FileId },
          x => x.Response.File,
          repositoryId: repositoryId,
          authenticationToken: authenticationToken);

      // A null response yields null here as well.
      if (request.Response != null)
        return request.Response.File;
      return null;
    }
    // CALL Operation: Operations/GetServerlUrlByProject (GetServerlUrlByProjectOperation)
    public string GetServerlUrlByProject(string repositoryId, string authenticationToken = null)
    {
      // The repository id is sent inside the request, not as the Create repository argument.
      var request = new GetServerlUrlByProjectRequest
      {
        RepositoryId = repositoryId
      };

      var response = this.m_client.Create(
              request,
              x => new { x.RepositoryId },
              x => new { x.Response.ServiceHostUrl },
              authenticationToken: authenticationToken)
          .Response;

      // Returns the ServiceHostUrl string from the response.
      return response.ServiceHostUrl;
    }
    // CALL Operation: Operations/GetSettingsBlobUri (GetSettingsBlobUriOperation)
    public Uri GetSettingsBlobUri(string repositoryId, string externalObjectIdentifier, string settingName, string authenticationToken = null)
    {
      // Both the identifier and the setting name go into the request, and the whole Response is
      // selected.
      var request = this.m_client.Create(
          new GetSettingsBlobUriRequest
          {
            ExternalObjectIdentifier = externalObjectIdentifier,
            SettingName = settingName
          },
          x => new { x.ExternalObjectIdentifier, x.SettingName },
          x => x.Response,
          repositoryId,
          authenticationToken: authenticationToken);

      // A Uri is built only when BlobUri is non-null. The Uri(string) constructor throws
      // UriFormatException if the string is not a well-formed absolute URI.
      if (request.Response.BlobUri != null)
        return new Uri(request.Response.BlobUri);
      return null;
    }

    // CALL Operation: Operations/GetSinglePendingInviteNotification (GetSinglePendingInviteNotificationOperation)
    public PendingInviteNotification GetSinglePendingInviteNotification(string authenticationToken = null)
    {
      // The request has no fields, and no repository id is given.
      var request = new GetSinglePendingInviteNotificationRequest();

      // The returned object replaces request. Its Response may be null, in which case null is
      // returned.
      request = m_client.Create(request, x => new { x }, x => new { x.Response }, authenticationToken: authenticationToken);
      if (request.Response == null)
        return null;
      return request.Response.PendingInviteNotification;
    }



    /// <summary>
    /// Starts getting the organization wide related items information.
    /// </summary>
    /// <param name="externalId">The external identifier.</param>
    /// <param name="type">The type.</param>
    /// <param name="revision">The revision.</param>
    /// <param name="altExternalId">The alt external identifier.</param>
    /// <param name="authenticationToken">The authentication token.</param>
    /// <returns>System.Guid.</returns>
    public Guid StartGetOrganizationWideRelatedItemsInfo(
      string externalId,
      FileSourceType type,
      int? revision = null,
      string altExternalId = null,
      string authenticationToken = null)
    {
      // Same fields as GetRelatedItemsInfo, but Create is called without a repository id.
      var request = new GetRelatedItemsInfoRequest
      {
        ExternalId = externalId,
        Type = type,
        Revision = revision,
        AltExternalId = altExternalId
      };
      // Reads TaskId.Value from the reply. If the reply carries no TaskId, Value throws
      // InvalidOperationException, so the start call must come back with a task id.
      return this.m_client.Create(
          request,
          x => new { x.ExternalId, x.Type, x.Revision, x.AltExternalId },
          x => x.Response,
          authenticationToken: authenticationToken).Response.TaskId.Value;
    }

    /// <summary>
    /// Continues the getting a organization wide information.
    /// </summary>
    /// <param name="taskId">The task identifier.</param>
    /// <param name="authenticationToken">The authentication token.</param>
    /// <returns>GetRelatedItemsInfoResponse.</returns>
    public GetRelatedItemsInfoResponse FinishGetOrganizationWideRelatedItemsInfo(Guid taskId, string authenticationToken = null)
    {
      // Only TaskId is set and selected; the other request fields stay at their defaults.
      var request = new GetRelatedItemsInfoRequest { TaskId = taskId };
      // Returns the reply as is. The polling loop below treats a reply that still carries a TaskId
      // as not yet final.
      return this.m_client.Create(
          request,
          x => new { x.TaskId },
          x => x.Response,
          authenticationToken: authenticationToken).Response;
    }
    /// <summary>
    /// Gets the organization wide related items information asynchronous.
    /// </summary>
    /// <param name="externalId">The external identifier.</param>
    /// <param name="type">The type.</param>
    /// <param name="revision">The revision.</param>
    /// <param name="altExternalId">The alt external identifier.</param>
    /// <param name="authenticationToken">The authentication token.</param>
    /// <returns>Task&lt;GetRelatedItemsInfoResponse&gt;.</returns>
    public async System.Threading.Tasks.Task<GetRelatedItemsInfoResponse> GetOrganizationWideRelatedItemsInfoAsync(
      string externalId,
      FileSourceType type,
      int? revision = null,
      string altExternalId = null,
      string authenticationToken = null)
    {
      // Starts the task synchronously, then asks for its result once straight away before any
      // delay.
      var taskId = this.StartGetOrganizationWideRelatedItemsInfo(externalId, type, revision, altExternalId, authenticationToken);
      var response = this.FinishGetOrganizationWideRelatedItemsInfo(taskId, authenticationToken);
      // Polls while the reply still has a TaskId, waiting 300 ms before each further Finish call.
      // If the third Finish call is the first without a TaskId, two delays run, about 600 ms in
      // total. ConfigureAwait(false) lets the loop continue off the caller's context, while the
      // Start and Finish calls themselves block.
      while (response.TaskId.HasValue)
      {
        await System.Threading.Tasks.Task.Delay(300).ConfigureAwait(false);
        response = this.FinishGetOrganizationWideRelatedItemsInfo(taskId, authenticationToken);
      }
      // The returned response is the first one without a TaskId.
      return response;
    }
  }
}
