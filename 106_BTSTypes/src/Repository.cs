/*
 * Builds the client-side entry point to one repository: a single Client created from the server
 * URL, a repository id or the default repository name, and the fixed schema name and version, with
 * credentials copied onto its token. That client is wrapped once in Operations and once in an
 * object per entity type. Each of these objects gets the same client and a short name string, and
 * each is exposed through a read-only property. Every constructor overload ends in the longest
 * one, which does all of this work. ExecuteMultipartRequest, DefaultRepositoryId and AuthHeaders
 * call through to the same client.
 */
using System;
using System.Collections.Generic;
using WSGSharp;
using BTSTypes.Utilities;
using BTSTypes.Objects;

namespace BTSTypes
{
    /// <summary>
    /// Implements both repository interfaces with one set of properties. buildMinimalTree reaches
    /// only the client, and every entity object is created whatever its value.
    /// </summary>
    public class Repository : IRepository, IRepositoryMinimalTree
    {
        /// <summary>
        /// Passed as the schema name, together with Version, to every Client this class creates;
        /// unlike the repository name, no constructor lets a caller override it.
        /// </summary>
        public const string PwdmSchemaName = "BtsSchema";
        /// <summary>
        ///     Name of PWDM repository
        /// </summary>
        public const string PwdmRepositoryName = "BTS--Global";

        /// <summary>
        ///     Version of PWDM schema
        /// </summary>
        public const int Version = 20200825;

        /// <summary>
        /// The one client behind Operations and every entity object, so the token and proxy
        /// settings made in the constructor apply to all of them.
        /// </summary>
        private readonly Client m_client;

        /// <summary>
        /// Built over the same client as the entity objects, so it shares their repository, schema
        /// and credentials.
        /// </summary>
        public IOperations Operations { get; }

        /// <summary>
        /// Each entity property is set once in the constructor and has no setter, so its object
        /// stays the same for the life of this instance.
        /// </summary>
        public IFileClass Files { get; }

        public IFileBindingClass FileBindings { get; }

        public IUploadClass Uploads { get; }


        public IDxMatrixClass DxMatrices { get; }

        public IDxMatrixRowClass DxMatrixRows { get; }

        public IProjectClass Projects { get; }

        public IProjectAttributeClass ProjectAttributes { get; }

        /// <summary>
        /// Gets the name string "PckgItemAttrTmplsSet", the same one PackageSubtypeTemplatesSets
        /// receives; the two differ only by the class created for them.
        /// </summary>
        public IProjectPackageItemAttributeTemplatesSetClass ProjectPackageItemAttributeTemplatesSets { get; }

        public IProjectSetItemAttributeTemplateClass ProjectSetItemAttributeTemplates { get; }

        /// <summary>
        /// Its type is the project package attribute template attribute class, although the
        /// property name says set item; it is built with the shared "Attr" name string.
        /// </summary>
        public IProjectPackageItemAttributeTemplateAttributeClass ProjectSetItemAttributeTemplateAttributes { get; }

        public IProjectPurposeClass ProjectPurposes { get; }

        public IProjectPurposeResponseClass ProjectPurposeResponses { get; }

        public IProjectLinkClass ProjectLinks { get; }

        public IProjectLinkOrInviteClass ProjectLinksOrInvites { get; }

        public IProjectParticipantClass ProjectParticipants { get; }

        public IProjectNumberingSettingClass ProjectNumberingSettings { get; }

        public IProjectCoverLetterTemplateClass ProjectCoverLetterTemplates { get; }

        public IProjectSchedulingSettingsClass ProjectSchedulingSettings { get; }

        public IPackageSubtypeClass PackageSubtypes { get; }

        public IPackageSubtypeTemplatesSetClass PackageSubtypeTemplatesSets { get; }

        public IPackageSubtypeTemplateClass PackageSubtypeTemplates { get; }

        public IOutgoingPackageFolderClass OutgoingPackageFolders { get; }

        public IOutgoingPackageFolderAttributeClass OutgoingPackageFolderAttributes { get; }

        public IOutgoingPackageClass OutgoingPackages { get; }

        public IOutgoingPackageAttributeClass OutgoingPackageAttributes { get; }

        public IOutgoingPackageHeadClass OutgoingPackagesHeads { get; }

        public IOutgoingRFIClass OutgoingRFIs { get; }

        public IOutgoingRFIQuestionClass OutgoingRfiQuestions { get; }

        public IOutgoingRFIQuestionFileClass OutgoingRfiQuestionFiles { get; }

        public IOutgoingRFIQuestionAnswerClass OutgoingRfiQuestionAnswers { get; }

        public IOutgoingRFIQuestionAnswerFileClass OutgoingRFIQuestionAnswerFiles { get; }

        public IOutgoingRfiQuestionAnswerRelatedPackageClass OutgoingRfiQuestionAnswerRelatedPackages { get; }

        public IOutgoingPackageItemClass OutgoingPackageItems { get; }

        public IOutgoingPackageItemAttributeClass OutgoingPackageItemAttributes { get; }

        public IOutgoingPackageItemAttributeTemplateClass OutgoingPackageItemAttributeTemplates { get; }

        public IOutgoingPackageItemAttributeTemplateAttributeClass OutgoingPackageItemAttributeTemplateAttributes { get; }

        public IOutgoingPackageItemResponseClass OutgoingPackageItemResponses { get; }

        public IOutgoingPackageItemResponseFileClass OutgoingPackageItemResponseFiles { get; }

        public IOutgoingPackageRecipientClass OutgoingPackageRecipients { get; }

        public IOutgoingPackageRecipientAttributeClass OutgoingPackageRecipientAttributes { get; }

        public IOutgoingCorrespondenceClass OutgoingCorrespondences { get; }

        public IOutgoingCorrespondenceFileClass OutgoingCorrespondenceFiles { get; }

        public IOutgoingCorrespondenceRecipientClass OutgoingCorrespondenceRecipients { get; }

        public IOutgoingCorrespondenceResponseClass OutgoingCorrespondenceResponses { get; }

        public IOutgoingCorrespondenceResponseFileClass OutgoingCorrespondenceResponseFiles { get; }

        /// <summary>
        /// The constructor builds incoming and outgoing entities in its own order, not the order
        /// declared here. Each object takes only the client and its name string, so none of them
        /// reads another.
        /// </summary>
        public IIncomingPackageClass IncomingPackages { get; }

        public IIncomingPackageHeadClass IncomingPackagesHeads { get; }

        public IIncomingPackageFolderClass IncomingPackageFolders { get; }

        public IIncomingPackageItemClass IncomingPackageItems { get; }

        public IIncomingPackageRecipientClass IncomingPackageRecipients { get; }

        public IIncomingPackageItemResponseClass IncomingPackageItemResponses { get; }

        public IIncomingPackageItemResponseFileClass IncomingPackageItemResponseFiles { get; }

        public IIncomingPackageItemResponseAdditionalReviewClass IncomingPackageItemResponseAdditionalReviews { get; }

        public IIncomingPackageItemResponseAdditionalReviewFileClass IncomingPackageItemResponseAdditionalReviewFiles { get; }

        public IIncomingRFIClass IncomingRFIs { get; }

        public IIncomingRfiRecipientClass IncomingRfiRecipients { get; }

        public IIncomingRFIQuestionClass IncomingRFIQuestions { get; }

        public IIncomingRFIQuestionAnswerClass IncomingRFIQuestionAnswers { get; }

        public IIncomingRFIQuestionAnswerFileClass IncomingRfiQuestionAnswerFiles { get; }
        
        public IIncomingRfiQuestionAnswerRelatedPackageClass IncomingRfiQuestionAnswerRelatedPackages { get; }

        public IIncomingRfiQuestionFileClass IncomingRFIQuestionFiles { get; }

        public IIncomingRfiQuestionRecipientAnswerClass IncomingRfiQuestionRecipientAnswers { get; }
        
        public IIncomingRfiQuestionRecipientAnswerAdvisoryAnswerClass IncomingRfiQuestionRecipientAnswerAdvisoryAnswers { get; }

        public IIncomingRfiQuestionRecipientAnswerFileClass IncomingRfiQuestionRecipientAnswerFiles { get; }
        
        public IIncomingRfiQuestionRecipientAnswerRelatedPackageClass IncomingRfiQuestionRecipientAnswerRelatedPackages { get; }

        public IIncomingCorrespondenceClass IncomingCorrespondences { get; }

        public IIncomingCorrespondenceFileClass IncomingCorrespondenceFiles { get; }

        public IIncomingCorrespondenceRecipientClass IncomingCorrespondenceRecipients { get; }

        public IIncomingCorrespondenceResponseClass IncomingCorrespondenceResponses { get; }

        public IIncomingCorrespondenceResponseFileClass IncomingCorrespondenceResponseFiles { get; }

        /// <summary>
        /// SharedPackageSavedUsers and the two storage settings classes get name strings equal to
        /// their class names without "Class", while notification settings gets "NotifSetting".
        /// </summary>
        public INotificationSettingClass NotificationSettings { get; }

        public ISharedPackageSavedUserClass SharedPackageSavedUsers { get; }

        public IDesignIntegrationStorageSettingsClass DesignIntegrationStorageSettings { get; }

        public IProjectShareStorageSettingsClass ProjectShareStorageSettings { get; }


        /// <summary>
        /// Static and settable from outside; no constructor here assigns it, so it stays null until
        /// a caller stores an instance.
        /// </summary>
        public static IRepository Default { get; set; }
        /// <summary>
        /// The URL exactly as passed in; the client receives the same string.
        /// </summary>
        public string Url { get; }
        /// <summary>
        /// Read from the client, which was built with either the caller's repository id or, when
        /// that id was null, PwdmRepositoryName.
        /// </summary>
        public string DefaultRepositoryId => this.m_client.Repository;
        /// <summary>
        /// The token's Base64 form, which depends on the username and password the constructor
        /// copied onto the token.
        /// </summary>
        public string AuthHeaders => this.m_client.Token.Base64;
        /// <summary>
        /// Resolves to the four-argument overload with imsAddress, username and password null. That
        /// overload reaches the full constructor with the default repository name and no product
        /// info, token provider or proxy.
        /// </summary>
        public Repository(string url)
            : this(url, null, null, null)
        {
        }

        /// <summary>
        /// The six-argument call reaches the full constructor with only the URL and product info
        /// set, so the default repository name is used.
        /// </summary>
        public Repository(string url, ProductInfo currentProductInfo)
            : this(url, null, null, null, null, currentProductInfo)
        {
            // This check runs only after the chained constructor has finished. A null argument
            // still throws ArgumentNullException, but only after the client and every entity
            // object have been built.
            if (currentProductInfo == null) throw new ArgumentNullException(nameof(currentProductInfo));
        }

        /// <summary>
        /// The given repository id replaces PwdmRepositoryName; credentials, product info and proxy
        /// stay null.
        /// </summary>
        public Repository(string url, string repositoryId)
            : this(url, repositoryId, null, null, null, null)
        {
        }

        /// <summary>
        /// Leaves repositoryId, product info and token provider null, so this overload always
        /// targets PwdmRepositoryName while still taking credentials and an optional proxy.
        /// </summary>
        public Repository(string url, Uri imsAddress, string username, string password, IHttpProxy httpProxy = null)
            : this(url, null, imsAddress, username, password, null, null, httpProxy)
        {
        }

        /// <summary>
        /// Every other overload ends here. tokenProvider, httpProxy and buildMinimalTree go to the
        /// Client unchanged, with defaults of null, null and false.
        /// </summary>
        public Repository(string url, string repositoryId, Uri imsAddress, string username, string password,
            ProductInfo currentProductInfo, SupplyChain.Authentication.TokenProviders.ITokenProvider tokenProvider = null, IHttpProxy httpProxy = null, bool buildMinimalTree = false)
        {
            this.Url = url;

            // Only null falls back: repositoryId "abc" is used as given, while null becomes
            // "BTS--Global".
            var repositoryName = repositoryId ?? PwdmRepositoryName;
            this.m_client = new Client(url, repositoryName, PwdmSchemaName, Version, currentProductInfo, httpProxy,
                tokenProvider, buildMinimalTree);

            // The token is filled in after the client is created, so these values are set on the
            // token instance the client holds rather than passed to the client's constructor.
            this.m_client.Token.ImsAddress = imsAddress;
            this.m_client.Token.Password = password;
            this.m_client.Token.Username = username;

            // Comes after the client is assigned; moving it above that assignment would pass a
            // null client.
            this.Operations = new Operations(this.m_client);

            // Each object below receives the shared client and a name string. Several share a
            // string, so the string alone does not identify the property: "Attr" goes to six
            // attribute classes, "PckgItemAttrTmpl" to three classes and "PckgItemAttrTmplsSet" to
            // two.
            this.DxMatrices = new DxMatrixClass(this.m_client, "DxM");
            this.DxMatrixRows = new DxMatrixRowClass(this.m_client, "DxMRow");
            this.Files = new FileClass(this.m_client, "File");
            this.FileBindings = new FileBindingClass(this.m_client, "BF");
            // Incoming name strings begin with IP, IncRfi or IncRFI, or IncCorr. Each string is
            // passed exactly as written, so renaming a property does not change the string.
            this.IncomingPackages = new IncomingPackageClass(this.m_client, "IP");
            this.IncomingPackagesHeads = new IncomingPackageHeadClass(this.m_client, "IPHd");
            this.IncomingPackageFolders = new IncomingPackageFolderClass(this.m_client, "IPFld");
            this.IncomingPackageItems = new IncomingPackageItemClass(this.m_client, "IPItem");
            this.IncomingPackageItemResponses = new IncomingPackageItemResponseClass(this.m_client, "IPItemResp");
            this.IncomingPackageItemResponseAdditionalReviews = new IncomingPackageItemResponseAdditionalReviewClass(
                this.m_client, "IPItemRespAdvsResp");
            this.IncomingPackageItemResponseAdditionalReviewFiles =
                new IncomingPackageItemResponseAdditionalReviewFileClass(this.m_client, "IPItemRespAdvsRespFile");
            this.IncomingPackageItemResponseFiles = new IncomingPackageItemResponseFileClass(this.m_client, "IPItemRespFile");
            this.IncomingPackageRecipients = new IncomingPackageRecipientClass(this.m_client, "IPRecip");
            this.IncomingRFIs = new IncomingRFIClass(this.m_client, "IncRfi");
            this.IncomingRFIQuestions = new IncomingRFIQuestionClass(this.m_client, "IncRfiQstn");
            this.IncomingRFIQuestionAnswers = new IncomingRFIQuestionAnswerClass(this.m_client, "IncRFIQstnAnswr");
            this.IncomingRfiQuestionAnswerFiles = new IncomingRFIQuestionAnswerFileClass(this.m_client, "IncRFIQstnAnswrFl");
            this.IncomingRfiQuestionAnswerRelatedPackages = new IncomingRfiQuestionAnswerRelatedPackageClass(this.m_client, "IncRFIQstnAnswrRltdPckg");
            this.IncomingRFIQuestionFiles = new IncomingRfiQuestionFileClass(this.m_client, "IncRFIQstnFl");
            this.IncomingRfiQuestionRecipientAnswers = new IncomingRfiQuestionRecipientAnswerClass(this.m_client, "IncRFIQstnRcpntAnswr");
            this.IncomingRfiQuestionRecipientAnswerAdvisoryAnswers = new IncomingRfiQuestionRecipientAnswerAdvisoryAnswerClass(this.m_client, "IncRFIQstnRcpntAnswrAdvsAnswr");
            this.IncomingRfiQuestionRecipientAnswerFiles = new IncomingRfiQuestionRecipientAnswerFileClass(this.m_client, "IncRFIQstnRcpntAnswrFl");
            this.IncomingRfiQuestionRecipientAnswerRelatedPackages = new IncomingRfiQuestionRecipientAnswerRelatedPackageClass(this.m_client, "IncRFIQstnRcpntAnswrRltdPckg");
            this.IncomingRfiRecipients = new IncomingRfiRecipientClass(this.m_client, "IncRfiRecip");
            this.IncomingCorrespondences = new IncomingCorrespondenceClass(this.m_client, "IncCorr");
            this.IncomingCorrespondenceFiles = new IncomingCorrespondenceFileClass(this.m_client, "IncCorrFl");
            this.IncomingCorrespondenceRecipients = new IncomingCorrespondenceRecipientClass(this.m_client, "IncCorrRecip");
            this.IncomingCorrespondenceResponses = new IncomingCorrespondenceResponseClass(this.m_client, "IncCorrResp");
            this.IncomingCorrespondenceResponseFiles = new IncomingCorrespondenceResponseFileClass(this.m_client, "IncCorrRespFl");
            this.NotificationSettings = new NotificationSettingClass(this.m_client, "NotifSetting");
            // Outgoing name strings begin with OP, OutRFI or OutCorr, except for the attribute and
            // template classes, which take "Attr", "PckgItemAttr" and "PckgItemAttrTmpl".
            this.OutgoingPackages = new OutgoingPackageClass(this.m_client, "OP");
            this.OutgoingPackageAttributes = new OutgoingPackageAttributeClass(this.m_client, "Attr");
            this.OutgoingPackageFolders = new OutgoingPackageFolderClass(this.m_client, "OPFld");
            this.OutgoingPackageFolderAttributes = new OutgoingPackageFolderAttributeClass(this.m_client, "Attr");
            this.OutgoingPackageItems = new OutgoingPackageItemClass(this.m_client, "OPItem");
            this.OutgoingPackageItemAttributes = new OutgoingPackageItemAttributeClass(this.m_client, "PckgItemAttr");
            this.OutgoingPackageItemAttributeTemplates =
                new OutgoingPackageItemAttributeTemplateClass(this.m_client, "PckgItemAttrTmpl");
            this.OutgoingPackageItemAttributeTemplateAttributes =
                new OutgoingPackageItemAttributeTemplateAttributeClass(this.m_client, "Attr");
            this.OutgoingPackageItemResponses = new OutgoingPackageItemResponseClass(this.m_client, "OPItemResp");
            this.OutgoingPackageItemResponseFiles = new OutgoingPackageItemResponseFileClass(this.m_client, "OPItemRespFl");
            this.OutgoingPackageRecipients = new OutgoingPackageRecipientClass(this.m_client, "OPRecip");
            this.OutgoingPackageRecipientAttributes =
                new OutgoingPackageRecipientAttributeClass(this.m_client, "Attr");
            this.OutgoingPackagesHeads = new OutgoingPackageHeadClass(this.m_client, "OPHd");
            this.OutgoingRFIs = new OutgoingRFIClass(this.m_client, "OutRFI");
            this.OutgoingRfiQuestions = new OutgoingRFIQuestionClass(this.m_client, "OutRFIQstn");
            this.OutgoingRfiQuestionAnswers = new OutgoingRFIQuestionAnswerClass(this.m_client, "OutRFIQstnAnswr");
            this.OutgoingRFIQuestionAnswerFiles = new OutgoingRFIQuestionAnswerFileClass(this.m_client, "OutRFIQstnAnswrFl");
            this.OutgoingRfiQuestionAnswerRelatedPackages = new OutgoingRfiQuestionAnswerRelatedPackageClass(this.m_client, "OutRFIQstnAnswrRltdPckg");
            this.OutgoingRfiQuestionFiles = new OutgoingRFIQuestionFileClass(this.m_client, "OutRFIQstnFl");
            this.OutgoingCorrespondences = new OutgoingCorrespondenceClass(this.m_client, "OutCorr");
            this.OutgoingCorrespondenceFiles = new OutgoingCorrespondenceFileClass(this.m_client, "OutCorrFl");
            this.OutgoingCorrespondenceRecipients = new OutgoingCorrespondenceRecipientClass(this.m_client, "OutCorrRecip");
            this.OutgoingCorrespondenceResponses = new OutgoingCorrespondenceResponseClass(this.m_client, "OutCorrResp");
            this.OutgoingCorrespondenceResponseFiles = new OutgoingCorrespondenceResponseFileClass(this.m_client, "OutCorrRespFl");
            // Project classes mostly use a Proj prefix. ProjectPurposes and
            // ProjectPurposeResponses take "PckgPurpTmpl" and "PckgPurpTmplResp", and the template
            // set classes reuse the package item strings.
            this.Projects = new ProjectClass(this.m_client, "Proj");
            this.ProjectAttributes = new ProjectAttributeClass(this.m_client, "Attr");
            this.ProjectCoverLetterTemplates = new ProjectCoverLetterTemplateClass(this.m_client, "ProjCovLetTmpl");
            this.ProjectSchedulingSettings = new ProjectSchedulingSettingsClass(this.m_client, "ProjectSchedulingSettings");
            this.ProjectLinks = new ProjectLinkClass(this.m_client, "ProjLnkProj");
            this.ProjectLinksOrInvites = new ProjectLinkOrInviteClass(this.m_client, "ProjLnkProjOInv");
            this.ProjectNumberingSettings = new ProjectNumberingSettingClass(this.m_client, "ProjNumSet");
            this.ProjectPackageItemAttributeTemplatesSets =
                new ProjectPackageItemAttributeTemplatesSetClass(this.m_client, "PckgItemAttrTmplsSet");
            this.ProjectParticipants = new ProjectParticipantClass(this.m_client, "ProjParticipant");
            this.ProjectPurposes = new ProjectPurposeClass(this.m_client, "PckgPurpTmpl");
            this.ProjectPurposeResponses = new ProjectPurposeResponseClass(this.m_client, "PckgPurpTmplResp");
            this.ProjectSetItemAttributeTemplates =
                new ProjectSetItemAttributeTemplateClass(this.m_client, "PckgItemAttrTmpl");
            this.ProjectSetItemAttributeTemplateAttributes =
                new ProjectPackageItemAttributeTemplateAttributeClass(this.m_client, "Attr");
            // PackageSubtypeTemplatesSets and PackageSubtypeTemplates reuse the two strings given
            // to the project template set and template classes, but different classes are created
            // for them.
            this.PackageSubtypes = new PackageSubtypeClass(this.m_client, "PckgSubtype");
            this.PackageSubtypeTemplatesSets = new PackageSubtypeTemplatesSetClass(this.m_client, "PckgItemAttrTmplsSet");
            this.PackageSubtypeTemplates = new PackageSubtypeTemplateClass(this.m_client, "PckgItemAttrTmpl");
            this.SharedPackageSavedUsers = new SharedPackageSavedUserClass(this.m_client, "SharedPackageSavedUser");
            this.DesignIntegrationStorageSettings = new DesignIntegrationStorageSettingsClass(this.m_client, "DesignIntegrationStorageSettings");
            this.ProjectShareStorageSettings = new ProjectShareStorageSettingsClass(this.m_client, "ProjectShareStorageSettings");
            // Receives the same client, and with it the token filled in above.
            this.Uploads = new UploadClass(this.m_client, "Upload");
        }

        /// <summary>
        /// Sends several CRUD requests in one call through the shared client and returns its
        /// results unchanged.
        /// </summary>
        public IEnumerable<object> ExecuteMultipartRequest(IEnumerable<ICrudRequestMessage> requests, string authenticationToken = null)
        {
            // Forwards both arguments untouched, including an authenticationToken left at its null
            // default.
            return this.m_client.ExecuteMultipartRequest(requests, authenticationToken);
        }
	}
}
