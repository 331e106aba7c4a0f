using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;
using WSGSharp;
using static BTSTypes.Operations;

namespace BTSTypes
{
    /// <summary>
    /// Class Operations.
    /// </summary>
    public partial class Operations : IOperations
    {
        /// <summary>
        /// finds referenced packages by object type and object id
        /// </summary>
        /// <param name="repositoryName">Project Bentley Connect Key</param>
        /// <param name="objectType">Object type</param>
        /// <param name="objectId"></param>
        public FindReferencedPackagesResponse FindReferencedPackages(string repositoryName, string objectType, string objectId)
        {
            return m_client.Create(new FindReferencedPackagesRequest
                                   {
                                       RepositoryName = repositoryName,
                                       ObjectType     = objectType,
                                       ObjectId       = objectId
                                   },
                                   x => new { x.RepositoryName, x.ObjectType, x.ObjectId },
                                   x => new { x.Response.IncomingPackages, x.Response.OutgoingPackages, x.Response.Drafts }
                                  ).Response;
        }

        /// <summary>
        /// Forwards incoming RFI to next package in the chain
        /// </summary>
        /// <param name="repositoryId">Project repository id</param>
        /// <param name="incomingRfiId">Incoming package id</param>
        /// <param name="authenticationToken">Application provided auth token for logged in user</param>
        /// <returns>Outgoing package id</returns>
        public OutgoingRFI ForwardIncomingRfi(string repositoryId, Guid incomingRfiId, string authenticationToken = null)
        {
            var request = new ForwardIncomingRfiRequest
                          {
                              IncomingPackageRfi = new IncomingRFI
                                                   {
                                                       Id = incomingRfiId
                                                   }
                          };

            return m_client.Create(request,
                                   x => new { x.IncomingPackageRfi },
                                   x => new { x.Response.OutgoingPackageRfi },
                                   repositoryId, authenticationToken)
                           .Response.OutgoingPackageRfi;
        }

        /// <summary>
        /// Generates attribute template XLS for any Proejct given in parameters    
        /// </summary>
        /// <param name="repositoryId">Project repository identifier</param>
        /// <param name="projectId">Project identifier</param>
        /// <param name="attributeTemplateIndex">Attribute template index</param>
        /// <param name="authenticationToken">Application provided sessionId auth token for logged in user</param>
        public File GenerateAttributeTemplateXls(
            string repositoryId, Guid projectId, int attributeTemplateIndex = 0, string authenticationToken = null
        )
        {
            var operation = new GenerateAttributeTemplateXlsRequest
            {
                Project = new Project
                {
                    Id = projectId
                },
                AttributeTemplateIndex = attributeTemplateIndex
            };

            return m_client.Create(operation,
                x => new
                {
                    x,
                    x.Project
                },
                x => new
                {
                    x.Response,
                    x.Response.File
                },
                repositoryId,
                authenticationToken).Response.File;
        }

        /// <summary>
        /// Generates attribute template XLS for package with given id.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier</param>
        /// <param name="packageId">Package identifier</param>
        /// <param name="authenticationToken">Application provided sessionId auth token for logged in user</param>
        public File GeneratePackageAttributeTemplateXls(
            string repositoryId, Guid packageId, string authenticationToken = null
        )
        {
            var operation = new GenerateAttributeTemplateXlsRequest
                            {
                                Package = new OutgoingPackage
                                          {
                                              Id = packageId
                                          }
                            };

            return m_client.Create(operation,
                                   x => new { x, x.Package },
                                   x => new
                                        {
                                            Response = new
                                                       {
                                                           File = new
                                                                  {
                                                                      x.Response.File.Id,
                                                                      x.Response.File.Name,
                                                                      x.Response.File.Url
                                                                  }
                                                       }
                                        },
                                   repositoryId,
                                   authenticationToken)
                           .Response.File;
        }

        /// <summary>
        /// Generates the cover letter for the package with given id.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier</param>
        /// <param name="id">Package identifier</param>
        /// <param name="authenticationToken">Application provided authentication token for logged in user</param>
        public void GenerateCoverLetter(string repositoryId, Guid id, string authenticationToken = null)
        {
            m_client.Create(new GenerateCoverLetterOperation
                            {
                                Package = new OutgoingPackage
                                          {
                                              Id = id
                                          }
                            },
                            x => x.Package.Id,
                            x => x.Package.Id,
                            repositoryId,
                            authenticationToken);
        }
        /// <summary>
        /// Generates attribute template XLS for dynamic models project 
        /// </summary>
        /// <param name="repositoryId">Project repository identifier</param>
        /// <param name="authenticationToken">Application provided sessionId auth token for logged in user</param>
        public File GenerateDxMTemplateXls(
            string repositoryId, string authenticationToken = null)
        {
            var operation = new GenerateDxMTemplateXlsRequest();

            return m_client.Create(operation,
                                   x => new { x },
                                   x => new
                                        {
                                            x.Response,
                                            x.Response.File
                                        },
                                   repositoryId,
                                   authenticationToken).Response.File;
        }


        /// <summary>
        /// Generates user notification. Primary outcome is sending email, but notification also
        /// is viewable via ANNOUNCEMENTS table data feed.
        /// </summary>
        public GenerateNotificationOperationResponse GenerateNotification(string repositoryId, string ticket, string authenticationToken = null)
        {
            return m_client.Create(new GenerateNotificationOperationRequest
                                   {
                                       EncryptedTicket = ticket
                                   },
                                   x => x.EncryptedTicket,
                                   x => x.Response,
                                   repositoryId, 
                                   authenticationToken).Response;
        }

        /// <summary>
        /// Generates user notification. Primary outcome is sending email, but notification also
        /// is viewable via ANNOUNCEMENTS table data feed.
        /// </summary>
        public GenerateNotificationOperationResponse GenerateNotification(string repositoryId, NotificationType type, Guid packageId, Guid? participantId = null, string additionalData = null, string authenticationToken = null)
        {
            var operationRequest = new GenerateNotificationOperationRequest()
                                   {
                                       Ticket = new GenerateNotificationTicket()
                                                {
                                                    NotificationType = type,
                                                    Package = packageId,
                                                    AdditionalData = additionalData
                                                }
                                   };

            if (participantId.HasValue)
            {
                operationRequest.Ticket.Participant = participantId.Value;
            }

            return m_client.Create(operationRequest,
                x => new { x.Ticket },
                x => x.Response,
                repositoryId,
                authenticationToken).Response;
        }

        /// <summary>
        /// Generates the packages information XLS.
        /// </summary>
        /// <param name="incomingPackages">The incoming packages.</param>
        /// <param name="outgoingPackages">The outgoing packages.</param>
        /// <param name="incomingPackagesFilter">The incoming packages filter.</param>
        /// <param name="outgoingPackagesFilter">The outgoing packages filter.</param>
        /// <param name="projectId">The project identifier.</param>
        /// <param name="projectRepositoryId">The project repository identifier.</param>
        /// <param name="authenticationToken">The authentication token.</param>
        public GeneratePackagesInfoXlsResponse GeneratePackagesInfoXls(IEnumerable<Guid> incomingPackages, IEnumerable<Guid> outgoingPackages, string incomingPackagesFilter, string outgoingPackagesFilter, Guid projectId, string projectRepositoryId, string authenticationToken = null)
        {
            var request = new GeneratePackagesInfoXlsRequest
            {
                IncomingPackages = incomingPackages?.Select(x => new GeneratePackagesInfoXlsRequest.GuidBox { Guid = x })
                                                    .ToList(),
                OutgoingPackages = outgoingPackages?.Select(x => new GeneratePackagesInfoXlsRequest.GuidBox { Guid = x })
                                                    .ToList(),
                IncomingPackagesFilter = incomingPackagesFilter == null ? (PackagesFilter?) null : ClientFilterToServer[incomingPackagesFilter],
                OutgoingPackagesFilter = outgoingPackagesFilter == null ? (PackagesFilter?) null : ClientFilterToServer[outgoingPackagesFilter]
            };

            return m_client.Create(request,
                                   x => new
                                        {
                                            x.IncomingPackages,
                                            x.OutgoingPackages,
                                            x.IncomingPackagesFilter,
                                            x.OutgoingPackagesFilter
                                        },
                                   x => new
                                        {
                                            x.Response.FileUrl,
                                            x.Response.FileName,
                                        },
                                   projectRepositoryId,
                                   authenticationToken)
                           .Response;
        }

        /// <summary>
        /// Generates the packages information XLS.
        /// </summary>
        /// <param name="incomingPackages">The incoming packages.</param>
        /// <param name="outgoingPackages">The outgoing packages.</param>
        /// <param name="incomingPackagesFilter">The incoming packages filter.</param>
        /// <param name="outgoingPackagesFilter">The outgoing packages filter.</param>
        /// <param name="projectId">The project identifier.</param>
        /// <param name="projectRepositoryId">The project repository identifier.</param>
        /// <param name="authenticationToken">The authentication token.</param>
        public Guid GeneratePackagesInfoXlsStart(IEnumerable<Guid> incomingPackages, IEnumerable<Guid> outgoingPackages, string incomingPackagesFilter, string outgoingPackagesFilter, Guid projectId, string projectRepositoryId, string authenticationToken = null)
        {
            var request = new GeneratePackagesInfoXlsRequest
                          {
                              IncomingPackages = incomingPackages?.Select(x => new GeneratePackagesInfoXlsRequest.GuidBox { Guid = x })
                                                                  .ToList(),
                              OutgoingPackages = outgoingPackages?.Select(x => new GeneratePackagesInfoXlsRequest.GuidBox { Guid = x })
                                                                  .ToList(),
                              IncomingPackagesFilter = incomingPackagesFilter == null || !ClientFilterToServer.ContainsKey(incomingPackagesFilter) ? (PackagesFilter?)null : ClientFilterToServer[incomingPackagesFilter],
                              OutgoingPackagesFilter = outgoingPackagesFilter == null || !ClientFilterToServer.ContainsKey(outgoingPackagesFilter) ? (PackagesFilter?)null : ClientFilterToServer[outgoingPackagesFilter]
                          };

            return m_client.StartAsyncOperation(projectRepositoryId,
                                                request,
                                                x => new
                                                     {
                                                         x.IncomingPackages,
                                                         x.OutgoingPackages,
                                                         x.IncomingPackagesFilter,
                                                         x.OutgoingPackagesFilter
                                                     },
                                                authenticationToken: authenticationToken);
        }

        /// <summary>
        /// Generates the packages information XLS.
        /// </summary>
        /// <param name="processId">The process identifier.</param>
        /// <param name="fileUrl">URL to the generated file</param>
        /// <param name="fileName">Name of the generated file</param>
        /// <param name="authenticationToken">The authentication token.</param>
        /// <returns>Returns bool which indicates whether the packages file has been generated</returns>
        public bool GeneratePackagesInfoXlsEnd(Guid processId, out string fileUrl, out string fileName, string authenticationToken = null)
        {
            fileUrl = null;
            fileName = null;

            var asyncOpResponse = m_client.GetAsyncOperationResponse<GeneratePackagesInfoXlsRequest>(processId,
                                                                     x => x.Response,
                                                                     authenticationToken);
            if (!asyncOpResponse.Completed)
            {
                return false;
            }

            fileUrl = asyncOpResponse.OperationRequest.Response.FileUrl;
            fileName = asyncOpResponse.OperationRequest.Response.FileName;

            return true;
        }

        /// <summary>
        /// Generates the PCSS link.
        /// </summary>
        /// <param name="projectId">The project identifier.</param>
        /// <param name="packageId">The package identifier.</param>
        /// <param name="packageType">Package table type</param>
        /// <param name="authenticationToken">The authentication token.</param>
        public string GeneratePweLink(Guid projectId, Guid packageId, NavigationPackage packageType, string authenticationToken = null)
        {
            return m_client.Create(new GeneratePweLinkRequest
                                   {
                                       ProjectId = projectId,
                                       PackageId = packageId,
                                       Package   = packageType,
                                       LinkType  = PweLinkType.Package
                                   },
                                   x => new
                                   {
                                       x.ProjectId,
                                       x.PackageId,
                                       x.Package,
                                       x.LinkType
                                   },
                                   x => new
                                   {
                                       x.Response.Link
                                   },
                                   authenticationToken: authenticationToken).Response.Link;
        }

        /// <summary>
        /// Generates the PCSS link.
        /// </summary>
        /// <param name="projectId">The project identifier.</param>
        /// <param name="itemId">The item identifier.</param>
        /// <param name="authenticationToken">The authentication token.</param>
        public string GeneratePweLink(Guid projectId, Guid itemId, string authenticationToken = null)
        {
            return m_client.Create(new GeneratePweLinkRequest
                                   {
                                       ProjectId = projectId,
                                       ItemId    = itemId,
                                       LinkType  = PweLinkType.Item
                                   },
                                   x => new
                                   {
                                       x.ProjectId,
                                       x.ItemId,
                                       x.LinkType
                                   },
                                   x => new
                                   {
                                       x.Response.Link
                                   },
                                   authenticationToken: authenticationToken).Response.Link;
        }

        public GenerateRfiReportResponse GenerateRfiReport(string repositoryId, IReadOnlyCollection<Guid> incomingPackages, IReadOnlyCollection<Guid> outgoingPackages, string authenticationToken = null)
        {
            var operationRequest = new GenerateRfiReportRequest
            {
                IncomingRfis = incomingPackages ?? Array.Empty<Guid>(),
                OutgoingRfis = outgoingPackages ?? Array.Empty<Guid>()
            };

            return m_client.Create(operationRequest,
                x => new { x.IncomingRfis, x.OutgoingRfis },
                x => new { x.Response.FileUrl, x.Response.FileName },
                repositoryId,
                authenticationToken).Response;
        }

        public Guid GenerateRfiReportStart(string repositoryId, IReadOnlyCollection<Guid> incomingPackages, IReadOnlyCollection<Guid> outgoingPackages, string authenticationToken = null)
        {
            var operationRequest = new GenerateRfiReportRequest
            {
                IncomingRfis = incomingPackages ?? Array.Empty<Guid>(),
                OutgoingRfis = outgoingPackages ?? Array.Empty<Guid>()
            };

            return m_client.StartAsyncOperation(
                repositoryId,
                operationRequest,
                x => new { x.IncomingRfis, x.OutgoingRfis },
                authenticationToken: authenticationToken);
        }

        public bool GenerateRfiReportEnd(Guid processId, out string fileUrl, out string fileName, string authenticationToken = null)
        {
            fileUrl = null;
            fileName = null;

            var asyncOpResponse = m_client.GetAsyncOperationResponse<GenerateRfiReportRequest>(processId, x => x.Response, authenticationToken);

            if (asyncOpResponse.Completed)
            {
                fileUrl = asyncOpResponse.OperationRequest.Response.FileUrl;
                fileName = asyncOpResponse.OperationRequest.Response.FileName;
            }

            return asyncOpResponse.Completed;
        }

        /// <summary>
        /// Gets the accept invite default project.
        /// </summary>
        /// <param name="inviteId">The invite identifier.</param>
        /// <param name="authenticationToken">The authentication token.</param>
        public GetAcceptInviteDefaultProjectResponse GetAcceptInviteDefaultProject(Guid inviteId, string authenticationToken = null)
        {
            return m_client.Create(new GetAcceptInviteDefaultProjectRequest
            {
                InvitationId = inviteId
            },
            x => x.InvitationId,
            x => x.Response,
            // There is no need to pass repository id here as server use empty string if value is null.
            authenticationToken: authenticationToken).Response;
        }

        /// <summary>
        /// Gets all existing project repository ids.
        /// </summary>
        /// <param name="authenticationToken">The authentication token.</param>
        public SortedSet<Guid> GetAllExistingProjectRepositoryIds(string authenticationToken = null)
        {
            var result = m_client.Create(new GetAllExistingProjectRepositoryIdsRequest(),
                x => new { },
                x => x.Response,
                authenticationToken: authenticationToken).Response;

            var set = new SortedSet<Guid>();
            if (string.IsNullOrEmpty(result.Collection.RepositoryIds))
            {
                return set;
            }

            foreach (var idStr in result.Collection.RepositoryIds.Split(','))
            {
                if (Guid.TryParse(idStr, out var id) && !set.Contains(id))
                {
                    set.Add(id);
                }
            }

            return set;
        }

        /// <summary>
        /// Gets all owned projects for current session's user.
        /// </summary>
        /// <param name="authenticationToken">The authentication token.</param>
        public ICollection<GetAllOwnedProjectsResponse.Project> GetAllOwnedProjects(string authenticationToken = null)
        {
            return m_client.Create(new GetAllOwnedProjectsRequest(),
                x => new { },
                x => new { x.Response.Projects },
                authenticationToken: authenticationToken).Response.Projects;
        }

        /// <summary>
        /// Gets all owned projects for current session's user.
        /// </summary>
        /// <param name="authenticationToken">The authentication token.</param>
        public async System.Threading.Tasks.Task<ICollection<GetAllOwnedProjectsResponse.Project>> GetAllOwnedProjectsAsync(
            string authenticationToken = null,
            System.Threading.CancellationToken cancellationToken = default)
        {
            var response = await Task.Run(() =>
            {
                return m_client.Create(new GetAllOwnedProjectsRequest(),
                    x => new { },
                    x => new { x.Response.Projects },
                    authenticationToken: authenticationToken);
            }, cancellationToken);

            return response.Response.Projects;
        }

        /// <summary>
        /// Gets the asset wise configurations.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier</param>
        /// <param name="entityId"></param>
        /// <param name="entityType">Type of the entity.</param>
        /// <param name="authenticationToken">Application provided authentication token for logged in user</param>
        /// <returns>ICollection&lt;AssetWiseConfiguration&gt;.</returns>
        public ICollection<AssetWiseConfiguration> GetAssetWiseConfigurations(string repositoryId, string entityId, AssetWiseConfigurationEntityType entityType, string authenticationToken = null)
        {
            return GetAssetWiseConfigurations(repositoryId, Guid.Parse(entityId), entityType, authenticationToken);
        }

        /// <summary>
        /// Gets the asset wise configurations.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier</param>
        /// <param name="entityId"></param>
        /// <param name="entityType">Type of the entity.</param>
        /// <param name="authenticationToken">Application provided authentication token for logged in user</param>
        /// <returns>ICollection&lt;AssetWiseConfiguration&gt;.</returns>
        public ICollection<AssetWiseConfiguration> GetAssetWiseConfigurations(
            string repositoryId, Guid entityId, AssetWiseConfigurationEntityType entityType, string authenticationToken = null)
        {
            var operation = new GetAssetWiseConfigurationsRequest
            {
                EntityId = entityId,
                EntityType = entityType
            };

            return m_client.Create(operation,
                x => new { x.EntityId, x.EntityType },
                x => new { x.Response.Configurations },
                repositoryId,
                authenticationToken).Response.Configurations;
        }

        /// <summary>
        /// Gets the audit.
        /// Request returns audit of package and all the related entities - attachments, comments and etc.
        /// </summary>
        /// <param name="repositoryId">Project repository identifier</param>
        /// <param name="auditedEntityId">Package identifier</param>
        /// <param name="authenticationToken">Application provided authentication token for logged in user</param>
        /// <returns>Audit record list</returns>
        public IEnumerable<GetAuditResponse.AuditRecord> GetAudit(string repositoryId, Guid auditedEntityId, string authenticationToken = null)
        {
            var operation = new GetAuditRequest
            {
                AuditedEntityId = auditedEntityId
            };

            return m_client.Create(operation,
                x => x.AuditedEntityId,
                x => x.Response.Records,
                repositoryId,
                authenticationToken).Response.Records;
        }

        /// <summary>
        /// Gets the client announcement.
        /// </summary>
        /// <param name="projectId">The project identifier.</param>
        /// <param name="authenticationToken">The authentication token.</param>
        public GetClientAnnouncementResponse GetClientAnnouncement(Guid projectId, string authenticationToken = null)
        {
            return m_client.Create(new GetClientAnnouncementRequest
            {
                ProjectId = projectId
            },
            x => x.ProjectId,
            x => x.Response,
            // There is no need to pass repository id here as server use empty string if value is null.
            authenticationToken: authenticationToken).Response;
        }

        /// <summary>
        /// Gets <see cref="IGetCorrespondenceAnswerFileOperationClass"/> object.
        /// </summary>
        public IGetCorrespondenceAnswerFileOperationClass GetCorrespondenceAnswerFileOperation
        {
            get => m_getCorrespondenceAnswerFileOperation ?? (m_getCorrespondenceAnswerFileOperation = new GetCorrespondenceAnswerFileOperationClass(m_client));
        }

        /// <summary>
        /// Get existing <see cref="IGetCorrespondenceQuestionFileOperationClass"/> object.
        /// </summary>
        public IGetCorrespondenceQuestionFileOperationClass GetCorrespondenceQuestionFileOperation
        {
            get => m_getCorrespondenceQuestionFileOperation ?? (m_getCorrespondenceQuestionFileOperation = new GetCorrespondenceQuestionFileOperationClass(m_client));
        }

        /// <summary>
        /// Gets the default notification settings stored in BTS DB.
        /// </summary>
        public IEnumerable<DefaultNotificationSetting> GetDefaultNotificationSettings(string repositoryId, IEnumerable<NotificationType> notificationTypes, string authenticationToken = null)
        {
            var operationRequest = new GetDefaultNotificationSettingsOperationRequest
                                   {
                                       NotificationTypes = notificationTypes?.Select(x => new GetDefaultNotificationSettingsOperationRequest.EnumBox
                                                                                            { EnumValue = x }).ToList()
                                   };

            return m_client.Create(operationRequest,
                x => x.NotificationTypes,
                x => x.Response.NotificationSettings,
                repositoryId,
                authenticationToken).Response.NotificationSettings;
        }

        /// <summary>
        /// Gets <see cref="IDraftDraftPackageOperationClass"/> object.
        /// </summary>
        public IDraftDraftPackageOperationClass GetDraftPackageOperation
        {
            get => m_getDraftPackageOperation ?? (m_getDraftPackageOperation = new DraftDraftPackageOperationClass(m_client));
        }

        /// <summary>
        /// Gets the draft packages list.
        /// </summary>
        /// <param name="projectRepositoryId">The project repository id.</param>
        /// <param name="draftPackagesIds">Draft packages ids.</param>
        /// <param name="listFilterType"><see cref="PackageType"/></param>
        /// <param name="authenticationToken">The authentication token.</param>
        /// <returns>Paginated collection of packages.</returns>
        public GetDraftPackageListResponse GetDraftPackageList(string projectRepositoryId, IEnumerable<Guid> draftPackagesIds, PackageType? listFilterType = null, string authenticationToken = null)
        {
            var operationRequest = new GetDraftPackageListRequest
                                   {
                                       ProjectBentleyConnectKey = projectRepositoryId,
                                       DraftPackagesIds = draftPackagesIds?.Select(x => new GetDraftPackageListRequest.GuidBox { Guid = x }).ToList(),
                                       ListFilterType = listFilterType
                                   };

            return m_client.Create(operationRequest,
                x => new
                {
                    x.ProjectBentleyConnectKey,
                    x.DraftPackagesIds,
                    x.ListFilterType
                },
                x => new
                {
                    x.Response.Packages,
                    x.Response.ProjectInfo
                },
                projectRepositoryId,
                authenticationToken).Response;
        }

        /// <summary>
        /// Gets the <see cref="IGetDraftPackageV2OperationClass"/> object.
        /// </summary>
        public IGetDraftPackageV2OperationClass GetDraftPackageV2Operation
        {
            get => m_getDraftPackageV2Operation ?? (m_getDraftPackageV2Operation = new GetDraftPackageV2OperationClass(m_client));
        }

        /// <summary>
        /// Gets the existing links for project.
        /// </summary>
        /// <param name="projectRepositoryId">The project repository id.</param>
        /// <param name="take">The number of links needed.</param>
        /// <param name="authenticationToken">The authentication token.</param>
        public ICollection<GetExistingProjectLinks_ProjectLinkData> GetExistingProjectLinks(string projectRepositoryId, int? take = null, string authenticationToken = null)
        {
            var request = new GetExistingProjectLinksRequest
            {
                ProjectBentleyConnectKey = projectRepositoryId
            };
            if (take.HasValue)
            {
                request.Take = take.Value;
                request = m_client.Create(request,
                    x => new
                    {
                        x.ProjectBentleyConnectKey,
                        x.Take
                    },
                    x => new
                    {
                        x.Response
                    },
                    authenticationToken: authenticationToken);
            }
            else
            {
                request = m_client.Create(request,
                    x => new
                    {
                        x.ProjectBentleyConnectKey
                    },
                    x => new
                    {
                        x.Response
                    },
                    // There is no need to pass repository id here as server use empty string if value is null.
                    authenticationToken: authenticationToken);
            }

            return request.Response.Links;
        }

        /// <summary>
        /// Gets the incoming package.
        /// </summary>
        /// <param name="projectRepositoryId">The project repository id.</param>
        /// <param name="incomingPackageId">The incoming package id.</param>
        /// <param name="authenticationToken">The authentication token.</param>
        public GetIncomingPackageResponse GetIncomingPackage(string projectRepositoryId, Guid incomingPackageId, string authenticationToken = null)
        {
            var operation = new GetIncomingPackageRequest(incomingPackageId);

            return m_client.Create(operation,
                                   x => new { x.IncomingPackageId },
                                   x => new { x.Response.Package, x.Response.Project },
                                   projectRepositoryId,
                                   authenticationToken)
                .Response;
        }
    }
}
