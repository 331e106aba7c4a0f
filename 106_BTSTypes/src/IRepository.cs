/*
 * Acts as the single entry point to every entity API of one repository service. Each get-only
 * property returns the interface for one entity type, so a caller goes from the repository to, for
 * example, OutgoingPackages, then calls Create or CreateRequest with a repository id. Direct
 * methods return results, while request builders return message objects. ExecuteMultipartRequest
 * accepts a sequence of ICrudRequestMessage with one optional token for all of them. Url,
 * DefaultRepositoryId and AuthHeaders expose connection details as strings, and the
 * BTSTypes.Objects using brings in the two storage settings interfaces.
 */
using BTSTypes.Objects;
using System.Collections.Generic;
using WSGSharp;

namespace BTSTypes
{
    /// <summary>Repository of type WSG. The repo contains all CRUD functions of all objects.</summary>
    public interface IRepository
    {
        /// <summary>
        /// Operations sits beside the entity accessors, and its members are defined by IOperations.
        /// </summary>
        IOperations Operations { get; }

        // File-Bindings

        IFileClass Files { get; }
        IFileBindingClass FileBindings { get; }
        /// <summary>
        /// Unlike the entity accessors, Uploads returns IUploadClass, which extends no base
        /// interface and hands back an id and an upload uri from StartUpload.
        /// </summary>
        IUploadClass Uploads { get; }

        // DX-Matrix

        IDxMatrixClass DxMatrices { get; }
        IDxMatrixRowClass DxMatrixRows { get; }

        // Project and Project attributes

        IProjectClass Projects { get; }
        /// <summary>
        /// ProjectAttributes returns an IOwnedClass-derived interface, so project attributes get
        /// Delete and Update through this accessor.
        /// </summary>
        IProjectAttributeClass ProjectAttributes { get; }

        // ProjectPackageItemAttributeTemplateSet

        IProjectPackageItemAttributeTemplatesSetClass ProjectPackageItemAttributeTemplatesSets { get; }

        // ProjectSetItemAttributeTemplate

        IProjectSetItemAttributeTemplateClass ProjectSetItemAttributeTemplates { get; }

        // ProjectPackageItemAttributeTemplateAttribute

        IProjectPackageItemAttributeTemplateAttributeClass ProjectSetItemAttributeTemplateAttributes { get; }

        // ProjectPurposeClass

        IProjectPurposeClass ProjectPurposes { get; }

        // ProjectPurposeResponseClass

        IProjectPurposeResponseClass ProjectPurposeResponses { get; }

        // ProjectLink

        IProjectLinkClass ProjectLinks { get; }

        /// <summary>
        /// ProjectLinksOrInvites is a separate accessor from ProjectLinks. Recipients can also be
        /// created from an invite id through OutgoingPackageRecipients.
        /// </summary>
        IProjectLinkOrInviteClass ProjectLinksOrInvites { get; }

        // ProjectParticipant

        IProjectParticipantClass ProjectParticipants { get; }

        // ProjectNumberingSetting

        IProjectNumberingSettingClass ProjectNumberingSettings { get; }

        // ProjectCoverLetterTemplate

        IProjectCoverLetterTemplateClass ProjectCoverLetterTemplates { get; }

        // ProjectScheduling

        IProjectSchedulingSettingsClass ProjectSchedulingSettings { get; }

        // PackageSubtype and PackageSubtypeTemplate

        IPackageSubtypeClass PackageSubtypes { get; }
        /// <summary>
        /// PackageSubtypeTemplates.Create takes both a setId and a subtypeId, matching entities
        /// created through this accessor and PackageSubtypes.
        /// </summary>
        IPackageSubtypeTemplatesSetClass PackageSubtypeTemplatesSets { get; }
        IPackageSubtypeTemplateClass PackageSubtypeTemplates { get; }

        // Package folder and folder attribute

        IOutgoingPackageFolderClass OutgoingPackageFolders { get; }
        /// <summary>
        /// Folder attributes are keyed by outgoingPackageFolderId, an id of the kind
        /// OutgoingPackageFolders creates.
        /// </summary>
        IOutgoingPackageFolderAttributeClass OutgoingPackageFolderAttributes { get; }

        // OutgoingPackage

        IOutgoingPackageClass OutgoingPackages { get; }
        /// <summary>
        /// No outgoing RFI recipient accessor appears in this group. RFI recipients are created
        /// through OutgoingPackageRecipients.CreateByRFI and CreateByRfiByInvite.
        /// </summary>
        IOutgoingPackageAttributeClass OutgoingPackageAttributes { get; }
        IOutgoingPackageHeadClass OutgoingPackagesHeads { get; }
        IOutgoingRFIClass OutgoingRFIs { get; }
        /// <summary>
        /// OutgoingRfiQuestions.Create takes an rfiId, and OutgoingRfiQuestionFiles.Create takes a
        /// questionId, giving a chain from RFI to question to attached file.
        /// </summary>
        IOutgoingRFIQuestionClass OutgoingRfiQuestions { get; }
        IOutgoingRFIQuestionFileClass OutgoingRfiQuestionFiles { get; }
        IOutgoingRFIQuestionAnswerClass OutgoingRfiQuestionAnswers { get; }
        /// <summary>
        /// Property names mix RFI and Rfi casing, as in OutgoingRfiQuestions beside
        /// OutgoingRFIQuestionAnswerFiles, so look them up case-insensitively.
        /// </summary>
        IOutgoingRFIQuestionAnswerFileClass OutgoingRFIQuestionAnswerFiles { get; }
        IOutgoingRfiQuestionAnswerRelatedPackageClass OutgoingRfiQuestionAnswerRelatedPackages { get; }

        // OutgoingPackageItem

        IOutgoingPackageItemClass OutgoingPackageItems { get; }

        // Package item attribute and attribute templates

        IOutgoingPackageItemAttributeClass OutgoingPackageItemAttributes { get; }
        /// <summary>
        /// Item attribute templates are created against an outgoing package id. Item attributes
        /// then reference a packageItemAttributeTemplateId plus a packageItemId from
        /// OutgoingPackageItems.
        /// </summary>
        IOutgoingPackageItemAttributeTemplateClass OutgoingPackageItemAttributeTemplates { get; }
        IOutgoingPackageItemAttributeTemplateAttributeClass OutgoingPackageItemAttributeTemplateAttributes { get; }
        IOutgoingPackageItemResponseClass OutgoingPackageItemResponses { get; }
        IOutgoingPackageItemResponseFileClass OutgoingPackageItemResponseFiles { get; }

        // OutgoingPackageRecipient

        IOutgoingPackageRecipientClass OutgoingPackageRecipients { get; }
        /// <summary>
        /// Recipient attributes take outgoingPackageRecipientId, an id of the kind
        /// OutgoingPackageRecipients creates.
        /// </summary>
        IOutgoingPackageRecipientAttributeClass OutgoingPackageRecipientAttributes { get; }

        // Outgoing legacy class for OutgoingPackageHead

        IOutgoingCorrespondenceClass OutgoingCorrespondences { get; }
        IOutgoingCorrespondenceFileClass OutgoingCorrespondenceFiles { get; }
        IOutgoingCorrespondenceRecipientClass OutgoingCorrespondenceRecipients { get; }
        IOutgoingCorrespondenceResponseClass OutgoingCorrespondenceResponses { get; }
        IOutgoingCorrespondenceResponseFileClass OutgoingCorrespondenceResponseFiles { get; }

        // IncomingPackage

        IIncomingPackageClass IncomingPackages { get; }
        IIncomingPackageHeadClass IncomingPackagesHeads { get; }
        IIncomingPackageFolderClass IncomingPackageFolders { get; }
        IIncomingPackageItemClass IncomingPackageItems { get; }

        // IncomingPackageRecipient

        IIncomingPackageRecipientClass IncomingPackageRecipients { get; }

        // Incoming package response class

        IIncomingPackageItemResponseClass IncomingPackageItemResponses { get; }
        IIncomingPackageItemResponseFileClass IncomingPackageItemResponseFiles { get; }

        // Incoming package item response additional review class

        IIncomingPackageItemResponseAdditionalReviewClass IncomingPackageItemResponseAdditionalReviews { get; }
        IIncomingPackageItemResponseAdditionalReviewFileClass IncomingPackageItemResponseAdditionalReviewFiles { get; }

        // IncomingRFI

        IIncomingRFIClass IncomingRFIs { get; }
        /// <summary>
        /// Counting IncomingRFIs, this is the largest group, with eleven accessors ending at
        /// IncomingRfiQuestionRecipientAnswerRelatedPackages.
        /// </summary>
        IIncomingRfiRecipientClass IncomingRfiRecipients { get; }
        IIncomingRFIQuestionClass IncomingRFIQuestions { get; }
        IIncomingRFIQuestionAnswerClass IncomingRFIQuestionAnswers { get; }
        IIncomingRFIQuestionAnswerFileClass IncomingRfiQuestionAnswerFiles { get; }
        IIncomingRfiQuestionAnswerRelatedPackageClass IncomingRfiQuestionAnswerRelatedPackages { get; }
        IIncomingRfiQuestionFileClass IncomingRFIQuestionFiles { get; }
        IIncomingRfiQuestionRecipientAnswerClass IncomingRfiQuestionRecipientAnswers { get; }
        IIncomingRfiQuestionRecipientAnswerAdvisoryAnswerClass IncomingRfiQuestionRecipientAnswerAdvisoryAnswers { get; }
        IIncomingRfiQuestionRecipientAnswerFileClass IncomingRfiQuestionRecipientAnswerFiles { get; }
        IIncomingRfiQuestionRecipientAnswerRelatedPackageClass IncomingRfiQuestionRecipientAnswerRelatedPackages { get; }

        // IncomingCorrespondence

        IIncomingCorrespondenceClass IncomingCorrespondences { get; }
        IIncomingCorrespondenceFileClass IncomingCorrespondenceFiles { get; }
        IIncomingCorrespondenceRecipientClass IncomingCorrespondenceRecipients { get; }

        // Incoming legacy class for IncomingCorrespondenceResponse

        IIncomingCorrespondenceResponseClass IncomingCorrespondenceResponses { get; }
        IIncomingCorrespondenceResponseFileClass IncomingCorrespondenceResponseFiles { get; }

        // NotificationSetting

        INotificationSettingClass NotificationSettings { get; }

        // SharedPackageSavedUser

        ISharedPackageSavedUserClass SharedPackageSavedUsers { get; }

        // DesignIntegrationStorageSettingsClass

        IDesignIntegrationStorageSettingsClass DesignIntegrationStorageSettings { get; }

        // ProjectShareStorageSettingsClass

        IProjectShareStorageSettingsClass ProjectShareStorageSettings { get; }

        string Url { get; }
        /// <summary>
        /// DefaultRepositoryId is a string, the same type as the repositoryId argument the entity
        /// methods take, so it can be passed straight through.
        /// </summary>
        string DefaultRepositoryId { get; }
        /// <summary>
        /// AuthHeaders is a single string held by the repository, while each direct method also
        /// accepts its own optional authenticationToken.
        /// </summary>
        string AuthHeaders { get; }

        /// <summary>
        /// Accepts request messages, such as the ICrudRequestMessage from
        /// ProjectParticipants.DeleteRequest, as one batch under a single optional token. Results
        /// come back as IEnumerable&lt;object&gt;, so callers must cast each element to use its
        /// entity members.
        /// </summary>
        IEnumerable<object> ExecuteMultipartRequest(IEnumerable<ICrudRequestMessage> requests, string authenticationToken = null);
    }
}
