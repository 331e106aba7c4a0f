/*
 * Declares the outgoing-package entity types and the client classes that create, update and delete
 * them. Each *Class uses the m_client it inherits from its base, and turns plain arguments into an
 * entity whose related objects are stubs carrying only an Id. It pairs that entity with a property
 * selector, so only the listed properties are written. The plain methods send at once through the
 * base class. The *Request variants instead return a request message built by m_client for the
 * caller to send. Relationship properties are described by RelatedClassAttribute, which gives a
 * relationship name, a target key and a Direction.
 */
namespace BTSTypes
{
    using BRIRIBEX.Model.Enum;
    using System;
    using WSGSharp;
    using System.Collections.Generic;
    using System.Linq;
    using System.Linq.Expressions;

    /// <summary>
    /// A File that links back to its owning package through the File_OP relationship; it adds no
    /// other data.
    /// </summary>
    public class OutgoingPackageFile : File
    {
        [RelatedClassAttribute("File_OP", "OP", Direction.Back, false, null)]
        public OutgoingPackage Package { get; set; }

    }

    /// <summary>
    /// A File that links back to its package through File_OP_CovLet, which keeps cover-letter files
    /// on a separate relationship from ordinary package files.
    /// </summary>
    public class OutgoingPackageCoverLetterFile : File
    {
        [RelatedClassAttribute("File_OP_CovLet", "OP", Direction.Back, false, null)]
        public OutgoingPackage Package { get; set; }
    }

    /// <summary>
    /// A cover-letter template linked back to a package through OP_CovLetTmpl; it is the type
    /// MakeExpression uses for the CoverLetterTemplate stub.
    /// </summary>
    public class OutgoingPackageCoverLetterTemplate : ProjectCoverLetterTemplate
    {
        [RelatedClassAttribute("OP_CovLetTmpl", "OP", Direction.Back, false, null)]
        public OutgoingPackage Package { get; set; }
    }

    #region Classes

    /// <summary>
    /// Builds outgoing-package create and update calls. Both Create overloads and both
    /// CreateRequest overloads share MakeExpression, so the rules for which fields are sent live in
    /// that one place.
    /// </summary>
    public class OutgoingPackageClass : Class<OutgoingPackage>, IOutgoingPackageClass
    {
        public OutgoingPackageClass(Client client, string className) : base(client, className) { }

        /// <summary>
        /// Returns a builder that holds one OutgoingPackage instance and the list of properties to
        /// write from it. The caller supplies the repository, the output selector and the token;
        /// none of them reach this method.
        /// </summary>
        private IExpressionBuilder<OutgoingPackage> MakeExpression(string name, Guid projectId, Guid? purposeTemplateId, string comment, DateTime? issueDueDate, int? issueReminderDaysBefore = null, ActiveDueDateType? acknowledgeDueType = null, DateTime? acknowledgeDueDate = null, int? acknowledgeDaysAfterIssue = null, int? acknowledgeReminderDaysBefore = null, ActiveDueDateType? responseDueType = null, DateTime? responseDueDate = null, int? responseDaysAfterIssue = null, int? responseReminderDaysBefore = null, Guid? projectItemAttributeTemplatesSetId = null, Guid? coverletterTemplate = null)
        {
            // PurposeTemplate is always given a stub. With no purposeTemplateId its Id is
            // Guid.Empty, so the relation is written as an empty id rather than left out.
            var input = new OutgoingPackage { Name = name, Project = new Project { Id = projectId }, PurposeTemplate = new ProjectPurpose { Id = purposeTemplateId.HasValue ? purposeTemplateId.Value : Guid.Empty } };
            var exprBuilder = m_client.CreateExpressionBuilder<OutgoingPackage>();
            // Name, Project and PurposeTemplate are added on every call, whatever else is null.
            exprBuilder.Add(input, x => new { x.Name, x.Project, x.PurposeTemplate });
            // Each block below follows the same pattern. It writes the value onto the same input
            // object and then adds a selector for that one property. A null argument therefore
            // leaves the property out of the request entirely instead of sending null.
            if (coverletterTemplate != null)
            {
                // Inside the null check, GetValueOrDefault returns the same value as Value.
                input.CoverLetterTemplate = new OutgoingPackageCoverLetterTemplate { Id = coverletterTemplate.GetValueOrDefault() };
                exprBuilder.Add(input, x => new { x.CoverLetterTemplate });
            }
            if (comment != null)
            {
                input.Comment = comment;
                exprBuilder.Add(input, x => new { x.Comment });
            }
            if (projectItemAttributeTemplatesSetId != null)
            {
                input.PackageItemAttributeTemplatesSet = new PackageItemAttributeTemplatesSet { Id = projectItemAttributeTemplatesSetId.GetValueOrDefault() };
                exprBuilder.Add(input, x => new { x.PackageItemAttributeTemplatesSet });
            }
            if (issueDueDate != null)
            {
                input.IssueDueDate = issueDueDate;
                exprBuilder.Add(input, x => new { x.IssueDueDate });
            }
            if (issueReminderDaysBefore != null)
            {
                input.IssueDueReminderDaysCount = issueReminderDaysBefore;
                exprBuilder.Add(input, x => new { x.IssueDueReminderDaysCount });
            }
            // The acknowledge and response groups each take a due type, a fixed date, a
            // days-after-issue count and a reminder count. Each is sent on its own, and nothing
            // here checks that the combination fits together.
            if (acknowledgeDueType != null)
            {
                input.AcknowledgeDueActiveType = acknowledgeDueType;
                exprBuilder.Add(input, x => new { x.AcknowledgeDueActiveType });
            }
            if (acknowledgeDueDate != null)
            {
                input.AcknowledgeDueDate = acknowledgeDueDate;
                exprBuilder.Add(input, x => new { x.AcknowledgeDueDate });
            }
            if (acknowledgeDaysAfterIssue != null)
            {
                input.AcknowledgeDueDaysAfterIssue = acknowledgeDaysAfterIssue;
                exprBuilder.Add(input, x => new { x.AcknowledgeDueDaysAfterIssue });
            }
            if (acknowledgeReminderDaysBefore != null)
            {
                input.AcknowledgeDueReminderDaysCount = acknowledgeReminderDaysBefore;
                exprBuilder.Add(input, x => new { x.AcknowledgeDueReminderDaysCount });
            }
            if (responseDueType != null)
            {
                input.ResponseDueActiveType = responseDueType;
                exprBuilder.Add(input, x => new { x.ResponseDueActiveType });
            }
            if (responseDueDate != null)
            {
                input.ResponseDueDate = responseDueDate;
                exprBuilder.Add(input, x => new { x.ResponseDueDate });
            }
            if (responseDaysAfterIssue != null)
            {
                input.ResponseDueDaysAfterIssue = responseDaysAfterIssue;
                exprBuilder.Add(input, x => new { x.ResponseDueDaysAfterIssue });
            }
            if (responseReminderDaysBefore != null)
            {
                input.ResponseDueReminderDaysCount = responseReminderDaysBefore;
                exprBuilder.Add(input, x => new { x.ResponseDueReminderDaysCount });
            }
            return exprBuilder;
        }


        /// <summary>
        /// Convenience overload that asks back only for Id through x =&gt; x.Id. The returned
        /// package should not be relied on for any other property.
        /// </summary>
        public OutgoingPackage Create(string repositoryId, string name, Guid projectId, Guid? purposeTemplateId = null, string comment = null, DateTime? issueDueDate = null, int? issueReminderDaysBefore = null, ActiveDueDateType? acknowledgeDueType = null, DateTime? acknowledgeDueDate = null, int? acknowledgeDaysAfterIssue = null, int? acknowledgeReminderDaysBefore = null, ActiveDueDateType? responseDueType = null, DateTime? responseDueDate = null, int? responseDaysAfterIssue = null, int? responseReminderDaysBefore = null, Guid? projectItemAttributeTemplatesSetId = null, Guid? coverletterTemplate = null, string authenticationToken = null)
        {
            return Create(repositoryId, x => x.Id, name, projectId, purposeTemplateId, comment, issueDueDate, issueReminderDaysBefore, acknowledgeDueType, acknowledgeDueDate, acknowledgeDaysAfterIssue, acknowledgeReminderDaysBefore, responseDueType, responseDueDate, responseDaysAfterIssue, responseReminderDaysBefore, projectItemAttributeTemplatesSetId, coverletterTemplate, authenticationToken);
        }

        /// <summary>
        /// authenticationToken goes only to the base Create. MakeExpression never sees it, so it
        /// has no effect on which fields are written.
        /// </summary>
        public OutgoingPackage Create(string repositoryId, Expression<Func<OutgoingPackage, object>> outExpression, string name, Guid projectId, Guid? purposeTemplateId = null, string comment = null, DateTime? issueDueDate = null, int? issueReminderDaysBefore = null, ActiveDueDateType? acknowledgeDueType = null, DateTime? acknowledgeDueDate = null, int? acknowledgeDaysAfterIssue = null, int? acknowledgeReminderDaysBefore = null, ActiveDueDateType? responseDueType = null, DateTime? responseDueDate = null, int? responseDaysAfterIssue = null, int? responseReminderDaysBefore = null, Guid? projectItemAttributeTemplatesSetId = null, Guid? coverletterTemplate = null, string authenticationToken = null)
        {
            var exprBuilder = MakeExpression(name, projectId, purposeTemplateId, comment, issueDueDate, issueReminderDaysBefore, acknowledgeDueType, acknowledgeDueDate, acknowledgeDaysAfterIssue, acknowledgeReminderDaysBefore, responseDueType, responseDueDate, responseDaysAfterIssue, responseReminderDaysBefore, projectItemAttributeTemplatesSetId, coverletterTemplate);
            return Create(repositoryId, exprBuilder, outExpression, authenticationToken);
        }

        /// <summary>
        /// Same defaults as the Create overload above, including the Id-only output selector. No
        /// token is taken, because the request message is sent later by the caller.
        /// </summary>
        public ICreateRequestMessage<OutgoingPackage> CreateRequest(string repositoryId, string name, Guid projectId, Guid? purposeTemplateId = null, string comment = null, DateTime? issueDueDate = null, int? issueReminderDaysBefore = null, ActiveDueDateType? acknowledgeDueType = null, DateTime? acknowledgeDueDate = null, int? acknowledgeDaysAfterIssue = null, int? acknowledgeReminderDaysBefore = null, ActiveDueDateType? responseDueType = null, DateTime? responseDueDate = null, int? responseDaysAfterIssue = null, int? responseReminderDaysBefore = null, Guid? projectItemAttributeTemplatesSetId = null, Guid? coverletterTemplate = null)
        {
            return CreateRequest(repositoryId, x => x.Id, name, projectId, purposeTemplateId, comment, issueDueDate, issueReminderDaysBefore, acknowledgeDueType, acknowledgeDueDate, acknowledgeDaysAfterIssue, acknowledgeReminderDaysBefore, responseDueType, responseDueDate, responseDaysAfterIssue, responseReminderDaysBefore, projectItemAttributeTemplatesSetId, coverletterTemplate);

        }

        /// <summary>
        /// Builds the same expression as Create but hands it to m_client.CreateRequest without
        /// sending it. Note that repositoryId comes last in that call.
        /// </summary>
        public ICreateRequestMessage<OutgoingPackage> CreateRequest(string repositoryId, Expression<Func<OutgoingPackage, object>> outExpression, string name, Guid projectId, Guid? purposeTemplateId = null, string comment = null, DateTime? issueDueDate = null, int? issueReminderDaysBefore = null, ActiveDueDateType? acknowledgeDueType = null, DateTime? acknowledgeDueDate = null, int? acknowledgeDaysAfterIssue = null, int? acknowledgeReminderDaysBefore = null, ActiveDueDateType? responseDueType = null, DateTime? responseDueDate = null, int? responseDaysAfterIssue = null, int? responseReminderDaysBefore = null, Guid? projectItemAttributeTemplatesSetId = null, Guid? coverletterTemplate = null)
        {
            var exprBuilder = MakeExpression(name, projectId, purposeTemplateId, comment, issueDueDate, issueReminderDaysBefore, acknowledgeDueType, acknowledgeDueDate, acknowledgeDaysAfterIssue, acknowledgeReminderDaysBefore, responseDueType, responseDueDate, responseDaysAfterIssue, responseReminderDaysBefore, projectItemAttributeTemplatesSetId, coverletterTemplate);
            return m_client.CreateRequest(exprBuilder, outExpression, repositoryId);
        }

        /// <summary>
        /// Replaces a null PurposeTemplate or CoverLetterTemplate with a stub whose Id is
        /// Guid.Empty. An update then carries an empty id for these relations instead of a null
        /// object. The caller's input is changed in place.
        /// </summary>
        private static void FixNullRelations(OutgoingPackage input)
        {
            if (input.PurposeTemplate == null)
            {
                input.PurposeTemplate = new ProjectPurpose() { Id = Guid.Empty };
            }
            if (input.CoverLetterTemplate == null)
            {
                input.CoverLetterTemplate = new OutgoingPackageCoverLetterTemplate() { Id = Guid.Empty };
            }
        }

        /// <summary>
        /// FixNullRelations runs before the base update, so the caller's object keeps the empty-id
        /// stubs after this returns.
        /// </summary>
        public override OutgoingPackage Update(string repositoryId, Guid id, OutgoingPackage input, Expression<Func<OutgoingPackage, object>> propertyAccessExpression, string authenticationToken = null)
        {
            FixNullRelations(input);
            return base.Update(repositoryId, id, input, propertyAccessExpression, authenticationToken);
        }

        /// <summary>
        /// Same null-relation substitution as Update, applied before the base builds the request
        /// with both the input and output selectors.
        /// </summary>
        public override ISingleItemRequestMessage<OutgoingPackage> UpdateRequest(string repositoryId, Guid id, OutgoingPackage input, Expression<Func<OutgoingPackage, object>> inExpression, Expression<Func<OutgoingPackage, object>> outExpression)
        {
            FixNullRelations(input);
            return base.UpdateRequest(repositoryId, id, input, inExpression, outExpression);
        }

        /// <summary>
        /// Overload without an output selector. It still applies FixNullRelations first, so each of
        /// the three update paths treats null relations the same way.
        /// </summary>
        public override ISingleItemRequestMessage<OutgoingPackage> UpdateRequest(string repositoryId, Guid id, OutgoingPackage input, Expression<Func<OutgoingPackage, object>> inExpression)
        {
            FixNullRelations(input);
            return base.UpdateRequest(repositoryId, id, input, inExpression);
        }
    }

    /// <summary>
    /// Builds create calls for package folders. A folder always belongs to a package and may
    /// optionally sit under a parent folder.
    /// </summary>
    public class OutgoingPackageFolderClass : Class<OutgoingPackageFolder>, IOutgoingPackageFolderClass
    {
        public OutgoingPackageFolderClass(Client client, string className) : base(client, className) { }

        public OutgoingPackageFolder Create(string repositoryId, string name, PackageFolderType type, Guid outgoingPackageId, Guid? parentFolderId = null, string authenticationToken = null)
        {
            // ParentFolder stays null when no parentFolderId is given. The selector chosen below
            // must match this.
            var input = new OutgoingPackageFolder { Name = name, Type = type, Package = new OutgoingPackage { Id = outgoingPackageId }, ParentFolder = !parentFolderId.HasValue ? null : new OutgoingPackageFolder { Id = parentFolderId.Value } };
            // ParentFolder is listed only when an id was supplied. A folder created without one is
            // sent with just Name, Type and Package.
            return parentFolderId.HasValue ?
                Create(repositoryId, input, x => new { x.Name, x.Type, x.Package, x.ParentFolder }, authenticationToken) :
                Create(repositoryId, input, x => new { x.Name, x.Type, x.Package }, authenticationToken);
        }

        /// <summary>
        /// Request form of Create, using the same input and the same selector choice, but passed to
        /// m_client without a token.
        /// </summary>
        public ICreateRequestMessage<OutgoingPackageFolder> CreateRequest(string repositoryId, string name, PackageFolderType type, Guid outgoingPackageId, Guid? parentFolderId = null)
        {
            var input = new OutgoingPackageFolder { Name = name, Type = type, Package = new OutgoingPackage { Id = outgoingPackageId }, ParentFolder = !parentFolderId.HasValue ? null : new OutgoingPackageFolder { Id = parentFolderId.Value } };
            return parentFolderId.HasValue ?
                m_client.CreateRequest(input, x => new { x.Name, x.Type, x.Package, x.ParentFolder }, repositoryId) :
                m_client.CreateRequest(input, x => new { x.Name, x.Type, x.Package }, repositoryId);
        }
    }

    /// <summary>
    /// Attributes owned by a package folder. The OwnedClass base calls AddOwnerUpdateExpression
    /// when building updates.
    /// </summary>
    public class OutgoingPackageFolderAttributeClass : OwnedClass<OutgoingPackageFolderAttribute>, IOutgoingPackageFolderAttributeClass
    {
        public OutgoingPackageFolderAttributeClass(Client client, string className) : base(client, className)
        {
        }

        /// <summary>
        /// Caller supplies DataType and Value directly. All four properties are always written,
        /// including a null value.
        /// </summary>
        public OutgoingPackageFolderAttribute Create(string repositoryId, string name, AttributeDataType dataType, string value, Guid outgoingPackageFolderId, string authenticationToken = null)
        {
            return Create(repositoryId, new OutgoingPackageFolderAttribute { Folder = new OutgoingPackageFolder { Id = outgoingPackageFolderId }, Name = name, DataType = dataType, Value = value }, x => new { x.Folder, x.Name, x.DataType, x.Value }, authenticationToken);
        }

        /// <summary>
        /// DataType and Value are not set here directly. They are sent as whatever
        /// input.SetValue(value) leaves on the object.
        /// </summary>
        public OutgoingPackageFolderAttribute Create<T>(string repositoryId, string name, T value, Guid outgoingPackageFolderId, string authenticationToken = null)
        {
            var input = new OutgoingPackageFolderAttribute { Folder = new OutgoingPackageFolder { Id = outgoingPackageFolderId }, Name = name };
            input.SetValue(value);
            return Create(repositoryId, input, x => new { x.Folder, x.Name, x.DataType, x.Value }, authenticationToken);
        }

        /// <summary>
        /// Deletes by id passed as a string, together with a template whose Folder.Id is Guid.Empty
        /// and the selector x =&gt; x.Folder.Id. The trailing true is passed through to
        /// m_client.Delete unchanged.
        /// </summary>
        public override void Delete(string repositoryId, Guid id, string authenticationToken = null)
        {
            m_client.Delete(id.ToString(), new OutgoingPackageFolderAttribute { Folder = new OutgoingPackageFolder { Id = Guid.Empty } }, x => x.Folder.Id, repositoryId, authenticationToken, true);
        }

        /// <summary>
        /// Builds the same arguments as Delete, but returns the request message instead of sending
        /// it.
        /// </summary>
        public override IDeleteRequestMessage<OutgoingPackageFolderAttribute> DeleteRequest(string repositoryId, Guid id)
        {
            return m_client.DeleteRequest(id.ToString(), new OutgoingPackageFolderAttribute { Folder = new OutgoingPackageFolder { Id = Guid.Empty } }, x => x.Folder.Id, repositoryId, true);
        }

        /// <summary>
        /// Adds the Folder relation to every update, so the owner link is always part of the
        /// written properties.
        /// </summary>
        protected override void AddOwnerUpdateExpression(Guid id, IExpressionBuilder<OutgoingPackageFolderAttribute> exprBuilder)
        {
            var input = new OutgoingPackageFolderAttribute { Folder = new OutgoingPackageFolder { Id = Guid.Empty } }; //Empty, because set by framework from parent id
            exprBuilder.Add(input, x => x.Folder);
        }
    }

    /// <summary>
    /// Exposes only what the GetClass base provides for OutgoingPackageHead; it adds no members.
    /// </summary>
    public class OutgoingPackageHeadClass : GetClass<OutgoingPackageHead>, IOutgoingPackageHeadClass
    {
        public OutgoingPackageHeadClass(Client client, string className) : base(client, className) { }
    }

    /// <summary>
    /// Builds create calls for package items. Each item links a File to a folder, either a given
    /// folder or the package root.
    /// </summary>
    public class OutgoingPackageItemClass : Class<OutgoingPackageItem>, IOutgoingPackageItemClass
    {
        public OutgoingPackageItemClass(Client client, string className) : base(client, className) { }

        /// <summary>
        /// The File and the folder are passed as Id-only stubs. ExternalId is always listed, so a
        /// null externalId is written as null.
        /// </summary>
        public OutgoingPackageItem Create(string repositoryId, PackageItemType type, Guid fileId, Guid outgoingPackageFolderId, string externalId = null, string authenticationToken = null)
        {
            return Create(repositoryId, new OutgoingPackageItem { Type = type, Folder = new OutgoingPackageFolder { Id = outgoingPackageFolderId }, File = new File { Id = fileId }, ExternalId = externalId }, x => new { x.Type, x.Folder, x.File, x.ExternalId }, authenticationToken);
        }

        /// <summary>
        /// Takes a package id instead of a folder id. It sends a folder stub with Guid.Empty as its
        /// Id that carries the package stub, and lists x.Folder.Package so the package id inside
        /// that stub is written too.
        /// </summary>
        public OutgoingPackageItem CreateInRoot(string repositoryId, PackageItemType type, Guid fileId, Guid outgoingPackageId, string externalId = null, string authenticationToken = null)
        {
            return Create(repositoryId, new OutgoingPackageItem { Type = type, File = new File { Id = fileId }, Folder = new OutgoingPackageFolder { Id = Guid.Empty, Package = new OutgoingPackage { Id = outgoingPackageId } }, ExternalId = externalId }, x => new { x.Type, x.Folder, x.Folder.Package, x.File, x.ExternalId }, authenticationToken);
        }

        /// <summary>
        /// Request form of Create for a known folder, using the same entity and selector.
        /// </summary>
        public ICreateRequestMessage<OutgoingPackageItem> CreateRequest(string repositoryId, PackageItemType type, Guid fileId, Guid outgoingPackageFolderId, string externalId = null)
        {
            return m_client.CreateRequest(new OutgoingPackageItem { Type = type, Folder = new OutgoingPackageFolder { Id = outgoingPackageFolderId }, File = new File { Id = fileId }, ExternalId = externalId }, x => new { x.Type, x.Folder, x.File, x.ExternalId }, repositoryId);
        }

        /// <summary>
        /// Request form of CreateInRoot, using the same empty-folder-with-package stub. Here the
        /// package id parameter is named packageId.
        /// </summary>
        public ICreateRequestMessage<OutgoingPackageItem> CreateInRootRequest(string repositoryId, PackageItemType type, Guid fileId, Guid packageId, string externalId = null)
        {
            return m_client.CreateRequest(new OutgoingPackageItem { Type = type, File = new File { Id = fileId }, Folder = new OutgoingPackageFolder { Id = Guid.Empty, Package = new OutgoingPackage { Id = packageId } }, ExternalId = externalId }, x => new { x.Type, x.Folder, x.Folder.Package, x.File, x.ExternalId }, repositoryId);
        }
    }

    #endregion Classes

    #region Types

    /// <summary>
    /// Folder tree node. ParentFolder and Package point forward; Items and Attributes collect the
    /// objects that point back at this folder.
    /// </summary>
    public class OutgoingPackageFolder : Folder
    {
        [RelatedClassAttribute("OPFld_OPFlds", "OPFld", Direction.Forward, false, null)]
        public OutgoingPackageFolder ParentFolder { get; set; }
        [RelatedClassAttribute("OPFld_OPItems", "OPItem", Direction.Back, false, null)]
        public OutgoingPackageItem[] Items { get; set; }
        [RelatedClassAttribute("OPFld_Attrs", "Attr", Direction.Back, false, null)]
        public OutgoingPackageFolderAttribute[] Attributes { get; set; }
        [RelatedClassAttribute("OP_OPFlds", "OP", Direction.Forward, false, null)]
        public OutgoingPackage Package { get; set; }
    }

    /// <summary>
    /// An Attribute whose Folder points forward through OPFld_Attrs. This is the link that
    /// OutgoingPackageFolderAttributeClass fills on create, delete and update.
    /// </summary>
    public class OutgoingPackageFolderAttribute : Attribute
    {
        [RelatedClassAttribute("OPFld_Attrs", "OPFld", Direction.Forward, false, null)]
        public OutgoingPackageFolder Folder { get; set; }
    }

    /// <summary>
    /// Summary view of a package: name, code, type, issue status and confidentiality, plus back
    /// links to the full package and its recipients.
    /// </summary>
    public class OutgoingPackageHead : BtsEntity
    {
        public string Name { get; set; }
        public string Code { get; set; }
        public PackageType Type { get; set; }
        public IssueStatus IssueStatus { get; set; }
        public bool IsConfidential { get; set; }

        [RelatedClassAttribute("OPHd_OP", "OP", Direction.Back, false, null)]
        public OutgoingPackage Package { get; set; }
        [RelatedClassAttribute("OPHd_OPRecips", "OPRecip", Direction.Back, false, null)]
        public OutgoingPackageRecipient[] PackageRecipients { get; set; }
    }

    /// <summary>
    /// A file placed in an outgoing package. File and OriginFile are separate forward links.
    /// Attributes and Responses collect the objects that point back at the item.
    /// </summary>
    public class OutgoingPackageItem : PackageItem
    {
        [RelatedClassAttribute("OPFld_OPItems", "OPFld", Direction.Forward, false, null)]
        public OutgoingPackageFolder Folder { get; set; }
        [RelatedClassAttribute("File_OPItem", "File", Direction.Forward, false, null)]
        public File File { get; set; }
        [RelatedClassAttribute("File_OPItem_Origin", "File", Direction.Forward, false, null)]
        public File OriginFile { get; set; }
        [RelatedClassAttribute("OPItem_PckgItemAttrs", "PckgItemAttr", Direction.Back, false, null)]
        public OutgoingPackageItemAttribute[] Attributes { get; set; }
        [RelatedClassAttribute("OP_OPItems", "OP", Direction.Forward, false, null)]
        public OutgoingPackage Package { get; set; }
        [RelatedClassAttribute("OPItem_OPItemResp", "OPItemResp", Direction.Back, false, null)]
        public OutgoingPackageItemResponse[] Responses { get; set; }
        public string ExternalId { get; set; }

        /// <summary>
        /// Makes one new attribute per template, in the same order as the templates, each with a
        /// freshly generated Id and a reference to its template. Templates whose
        /// FileSystemAttributeType is None get a null Value. The rest take their value from file,
        /// converted to a string. An empty sequence gives an empty list.
        /// </summary>
        public static List<OutgoingPackageItemAttribute> GetPackageItemAttributes(IEnumerable<OutgoingPackageItemAttributeTemplate> templates, File file)
        {
            // The first Select only pairs each template with its attribute type, so that
            // FileSystemAttributeType is read once per template.
            return templates.Select(template => new { template = template, attrType = template.FileSystemAttributeType }).Select(i =>
              new OutgoingPackageItemAttribute
              {
                  Id = Guid.NewGuid(),
                  PackageItemAttributeTemplate = i.template,
                  Value = i.attrType != FileSystemAttributeType.None ? GetFileSystemAttributeValue(i.attrType, file).ToString() : null
              }).ToList();
        }

        /// <summary>
        /// Maps an attribute type to a value taken from file or from the clock. Any type other than
        /// the three listed returns null.
        /// </summary>
        private static object GetFileSystemAttributeValue(FileSystemAttributeType attributeType, File file)
        {
            switch (attributeType)
            {
                case FileSystemAttributeType.FileName:
                    return file.Name;
                case FileSystemAttributeType.FileSize:
                    // Size is returned boxed. The caller's ToString then produces its default text
                    // form, for example 2048 becomes "2048".
                    return file.Size;
                case FileSystemAttributeType.UploadTime:
                    // Uses the current UTC time rather than any time stored on the file. The "o"
                    // round-trip format gives ISO 8601 text with seven fractional-second digits
                    // and a trailing Z.
                    return DateTime.UtcNow.ToString("o");
                default:
                    return null;
            }
        }
    }

    #endregion Types
}
