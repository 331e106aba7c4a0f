/*
 * Loads an outgoing transmittal, incoming submittal or RFI from the Connect service together with
 * its project, and turns them into ProjectWise-side package and project-info objects. Most loaders
 * fetch the package and a project record (the drafts project request for drafts and templates, the
 * minimal one otherwise) and throw when either is missing. They then fill projectInfo through
 * ReadProjectInfo and run AddMissingAttributes. Transmittals and submittals finish with
 * MergeDraftWithProjectWise. Outgoing transmittals also reconcile their supplier matrix row with
 * the project's current matrix, and for a new version they pull folders and documents from the
 * package's related versions.
 */
using BRIRIBEX.Model.Enum;

using BTSTypes;

using Microsoft.Extensions.Logging;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;

using Bentley.Deliverables.Gateway;
using Bentley.Deliverables.Gateway.Helpers;
using Bentley.Deliverables.Gateway.Properties;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using Bentley.Deliverables.Gateway.Connection.PackageData;
using Bentley.Deliverables.Gateway.Connection;

using WSGSharp;

namespace Bentley.Deliverables.Gateway
{

    using static BTSTypes.Operations;

    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        // =============================================================================================
        // Methods
        // =============================================================================================

        #region Public methods

        public TransmittalTypes.PWTransmittal GetProjectAndTransmittalInfoByUri(ILogContext logScope, string bentleyConnectKey, PackageId transmittalUri, out TransmittalTypes.PWProjectInfo projectInfo,
              Guid projectGuid, bool isIssuedPackage, bool isNewVersion, bool isTemplate)
        {
            // Loads an outgoing transmittal with its project. Drafts (neither issued nor a new
            // version) come from DraftTransmittal; issued packages and new versions come from
            // GetOutgoingPackage. The package is then tied to the project's current matrix row and
            // purpose, marked as a template when requested or when it is a new version, and merged
            // with ProjectWise. projectInfo stays null until the project has been read.
            projectInfo = null;
            TransmittalTypes.PWOutgoingTransmittal package;
            // Holds the package's matrix row id. Guid.Empty means the package has no row, which
            // skips the row reconciliation below.
            var isSupplierRow = Guid.Empty;
            IssueStatus issueStatus;
            string purposeName;
            Guid packageId;
            BTSTypes.Project transmittalProject;
            DateTime? lastIssuedDate;
            Tuple<IEnumerable<TransmittalTypes.PWTrFolder>, IEnumerable<TransmittalTypes.PWTrDocument>> collisionFoldersAndDocuments = null;

            TransmittalTypes.TransmittalPWAttribute[] packageItemAttributeTemplates = null;

            if (!isIssuedPackage && !isNewVersion)
            {
                logScope.Log("GetProjectAndTransmittalInfoByUri. Fetching draft transmittal package: ({0})", transmittalUri);
                // The project request is sent before the draft is loaded, but its response is read
                // only further down, after the draft package has been checked.
                var multipleRequest = GetTransmittalProjectForDraftsRequest(logScope, bentleyConnectKey);
                m_wsgClient.ExecuteMultipartRequest(new ICrudRequestMessage[] { multipleRequest });

                var pkg = DraftTransmittal.GetDraftPackage(logScope, m_wsgClientMinimalTree, transmittalUri);

                if (pkg == null)
                {
                    throw new Exception(Resources.ErrorPackageNotFound);
                }

                package = new PWOutgoingTransmittal(bentleyConnectKey, pkg, CurrentUser);

                if (pkg.DxMatrixRow != null)
                {
                    isSupplierRow = pkg.DxMatrixRow.Id;
                }

                issueStatus = pkg.IssueStatus;
                purposeName = pkg.PurposeName;
                packageId = pkg.Id;
                lastIssuedDate = pkg.IssuedDate;
                // Reads the project answer from the multipart request sent above. SingleOrDefault
                // gives null when none came back, which the check after both branches handles, and
                // throws if more than one came back.
                transmittalProject = multipleRequest.GetResponseAsync().Result.SingleOrDefault();

                if (isTemplate && pkg.PackageItemAttributeTemplates != null)
                {
                    // Attribute templates are kept only for templates, ordered by SequenceNumber,
                    // and later replace projectInfo.AttributeSet.
                    packageItemAttributeTemplates =
                        pkg.PackageItemAttributeTemplates.OrderBy(x => x.SequenceNumber).Select(TransmittalTypes.TransmittalPWAttribute.CreateAttribute).ToArray();
                }
            }
            else
            {
                var pkg = GetOutgoingPackage(logScope, transmittalUri).Package;

                if (pkg == null)
                {
                    throw new Exception(Resources.ErrorPackageNotFound);
                }

                // A plain issued package needs only the minimal project; templates and new
                // versions use the drafts project request instead.
                transmittalProject = isIssuedPackage && !isTemplate && !isNewVersion ? GetMinimalTransmittalProject(logScope, bentleyConnectKey) : GetTransmittalProjectForDrafts(logScope, bentleyConnectKey);
                package = new PWOutgoingTransmittalFromInfo(bentleyConnectKey, pkg, CurrentUser, isNewVersion);

                if (pkg.DxMatrixRow != null)
                {
                    isSupplierRow = pkg.DxMatrixRow.Id;
                }

                issueStatus = pkg.IssueStatus;
                purposeName = pkg.PurposeName;
                packageId = pkg.Id;

                if (isNewVersion)
                {
                    // For a new version, the folders and documents of the other versions are
                    // collected for the merge, and the last issued date becomes the latest one
                    // across all versions.
                    collisionFoldersAndDocuments = HarvestDocumentsFromRelatedVersions(logScope, bentleyConnectKey, pkg, out var issuedDate);
                    lastIssuedDate = issuedDate;
                }
                else
                {
                    lastIssuedDate = pkg.IssuedDate;
                }

                if (isTemplate && pkg.PackageItemAttributeTemplates != null)
                {
                    packageItemAttributeTemplates = pkg.PackageItemAttributeTemplates.OrderBy(x => x.SequenceNumber).Select(TransmittalTypes.TransmittalPWAttribute.CreateAttribute).ToArray();
                }
            }

            if (transmittalProject == null)
            {
                throw new Exception(Resources.ErrorProjectNotFound);
            }

            projectInfo = ReadProjectInfo(logScope, transmittalProject, CurrentUser, projectGuid);

            // The package's template attributes replace the project's attribute set, and the
            // package is marked as a template of its own id.
            if (isTemplate && packageItemAttributeTemplates != null)
            {
                projectInfo.AttributeSet = packageItemAttributeTemplates;
                package.MarkAsTemplate(packageId);
            }

            AddMissingAttributes(logScope, projectInfo.ProjectWiseUri, transmittalProject.Id, projectInfo.LinkedProjectID, projectGuid);

            // This runs only when the project has a current matrix and the package points at a
            // row. If that row is no longer in the matrix, the package's row is cleared and the
            // old row is fetched. Coded, closed or template packages adopt a current row with the
            // same purpose and row name, provided its purpose matches the package's. Other
            // packages keep the old row id, flagged as different, with the old row name.
            if (transmittalProject.CurrentDxMatrix != null && isSupplierRow != Guid.Empty)
            {
                // Get s2b matrix atime in BC.
                var s2bRowTransmittalRowId = isSupplierRow;

                // check if supplier row in transmittal is the same to the one in BC.
                if (s2bRowTransmittalRowId != Guid.Empty && transmittalProject.CurrentDxMatrix.Rows.All(x => x.Id != s2bRowTransmittalRowId))
                {
                    package.ClearDxmRow();
                    // The old row is read by id. If it no longer exists, the package stays without
                    // a row because it was cleared just above.
                    logScope.Log("Client.DxMatrixRows.Get ({0}, {1})", bentleyConnectKey, s2bRowTransmittalRowId);
                    var oldRow = m_wsgClient.DxMatrixRows.Get(bentleyConnectKey, s2bRowTransmittalRowId);

                    if (oldRow != null)
                    {
                        if (issueStatus == IssueStatus.CODED || issueStatus == IssueStatus.CLOSED || isTemplate)
                        {
                            var matchingSupplierRow =
                                transmittalProject.CurrentDxMatrix.Rows.FirstOrDefault(x => x.PurposeName == oldRow.PurposeName && x.RowName == oldRow.RowName);

                            if (matchingSupplierRow != null && matchingSupplierRow.PurposeName == purposeName)
                            {
                                var newRowData = matchingSupplierRow.GetParsedData();
                                var oldRowData = oldRow.GetParsedData();

                                // Rows count as the same when the maximum response period matches
                                // and both sides have the same number of attributes and
                                // recipients. In addition, each new attribute must match an old
                                // one by name and value, and each new recipient by email, comment
                                // and response type, with text compared ignoring case. For
                                // example, Phase=A matches phase=a, but a recipient whose comment
                                // differs makes the rows different.
                                var isSameRow = newRowData.MaxRespPeriod == oldRowData.MaxRespPeriod
                                                && newRowData.Attributes.Count == oldRowData.Attributes.Count
                                                && newRowData.Recipients.Count == oldRowData.Recipients.Count
                                                && newRowData.Attributes.All(x => oldRowData.Attributes.Any(
                                                    y => y.Name.Equals(x.Name, StringComparison.InvariantCultureIgnoreCase)
                                                         && y.Value.Equals(x.Value, StringComparison.InvariantCultureIgnoreCase)))
                                                && newRowData.Recipients.All(
                                                    x => oldRowData.Recipients.Any(
                                                        y => y.Email.Equals(x.Email, StringComparison.InvariantCultureIgnoreCase)
                                                             && y.Comment.Equals(x.Comment, StringComparison.InvariantCultureIgnoreCase)
                                                             && y.ResponseType == x.ResponseType));

                                package.SetDxmRowId(matchingSupplierRow.Id, isSameRow);
                            }
                        }
                        else
                        {
                            package.SetDxmRowId(s2bRowTransmittalRowId, false, oldRow.RowName);
                        }
                    }
                }
            }

            // A package without a purpose id gets one looked up from the project's purposes by the
            // package's purpose.
            if (Guid.Empty == package.Purpose.Id)
            {
                package.Purpose.Id = LoadOutgoingTransmittalPurposeId(transmittalProject.Purposes, package.Purpose);
            }

            // Every new version is marked as a template of the package it came from, whatever
            // isTemplate says.
            if (isNewVersion)
            {
                package.MarkAsTemplate(packageId);
            }

            // collisionFoldersAndDocuments is null unless this is a new version.
            MergeDraftWithProjectWise(package, isNewVersion, collisionFoldersAndDocuments, lastIssuedDate);

            return package;
        }

        /// <summary>
        /// Collects folders and documents from every other version of the package. Through
        /// lastIssuedDate it reports the later of two dates: the package's own issued date
        /// (DateTime.MinValue when it has none) and the latest issued date among related versions.
        /// Folder ids are replaced by synthetic ints counted down from just below int.MaxValue. The
        /// returned sequences are lazy LINQ queries, evaluated when the caller enumerates them.
        /// </summary>
        protected virtual Tuple<IEnumerable<TransmittalTypes.PWTrFolder>, IEnumerable<TransmittalTypes.PWTrDocument>> HarvestDocumentsFromRelatedVersions(
            ILogContext logScope,
            string bentleyConnectKey,
            BTSTypes.Operation.GetOutgoingPackage.OutgoingPackageInfo package,
            out DateTime lastIssuedDate)
        {
            var currentPackageId = package.Id;
            lastIssuedDate = package.IssuedDate.GetValueOrDefault();
            var relatedVersions = package.RelatedVersionedPackages.Where(r => r.Id != currentPackageId).ToArray();
            var documentKeys = relatedVersions.Select(r => r.Id).ToList();

            // With no other versions, both sequences are empty and lastIssuedDate keeps the
            // package's own date.
            if (!documentKeys.Any())
            {
                return new Tuple<IEnumerable<TransmittalTypes.PWTrFolder>, IEnumerable<TransmittalTypes.PWTrDocument>>(Array.Empty<TransmittalTypes.PWTrFolder>(), Array.Empty<TransmittalTypes.PWTrDocument>());
            }

            // Only versions with an issued date are considered, and the latest one replaces
            // lastIssuedDate if it is later.
            var latestIssue = relatedVersions.Where(v => v.IssuedDate.HasValue).OrderBy(v => v.IssuedDate).LastOrDefault();

            if (latestIssue is object && latestIssue.IssuedDate is DateTime latestIssuedDate && latestIssuedDate > lastIssuedDate)
            {
                lastIssuedDate = latestIssue.IssuedDate.Value;
            }

            logScope.Log("Client.OutgoingPackages.GetAllRequest * {0}", documentKeys.Count);
            // One request is built per related version, and all of them are sent together in a
            // single multipart call below.
            var packageRequests = documentKeys.Select(r => m_wsgClient.OutgoingPackages.GetAllRequest(
                bentleyConnectKey,
                p => new
                {
                    p,
                    Folders = p.Folders.Select(f => new { f, f.ParentFolder, f.Package }),
                    Items = p.Items.Select(i => new { i, i.File, i.Folder, i.Package })
                },
                p => p.Id == r)).ToArray();
            logScope.Log("Client.ExecuteMultipartRequest ({0})", bentleyConnectKey);
            m_wsgClient.ExecuteMultipartRequest(packageRequests);

            // Versions whose request returned null are skipped; for the rest, the first package of
            // each response is used.
            var relatedPackages = packageRequests
                .Where(r => r.GetResponseAsync().Result != null).Select(r => r.GetResponseAsync().Result.First()).ToArray();

            // Root folders (those with no parent) are left out, and items in them get folder id 0
            // below.
            var folders = relatedPackages.SelectMany(p => p.Folders).Where(f => f.ParentFolder != null).ToArray();
            // Ids are handed out by post-decrement. With 3 folders, nextFolderId starts at
            // 2147483647 - 3 - 1 = 2147483643, and the folders get 2147483643, 2147483642 and
            // 2147483641. The key pairs package id with folder id, so the same folder id in two
            // versions gets two ints; a repeated pair would make ToDictionary throw.
            var nextFolderId = int.MaxValue - folders.Length - 1;
            var folderIdMap = folders.ToDictionary(f => new Tuple<Guid, Guid>(f.Package.Id, f.Id), f => nextFolderId--);
            int getFolderIdFn(Guid folderId, Guid packageId)
            {
                return folderIdMap[new Tuple<Guid, Guid>(packageId, folderId)];
            }

            TransmittalTypes.PWTrDocument ConvertItemToTrDocument(BTSTypes.OutgoingPackageItem d)
            {
                var trDocument = new TransmittalTypes.PWTrDocument(d);

                trDocument.FolderId = d.Folder != null && d.Folder.ParentFolder != null ?
                    getFolderIdFn(d.Folder.Id, d.Package.Id) : 0;

                return trDocument;
            }

            var folderCollection = folders.Select(f => new TransmittalTypes.PWTrFolder(f, getFolderIdFn));
            // Obsolete items are dropped, and so are items whose ExternalId does not give a
            // ProjectWise document id.
            var files = relatedPackages
                .SelectMany(p => p.Items)
                .Where(d => d.Type != PackageItemType.OBSOLETE && Guid.Empty != PWHelper.GetPWDocId(d.ExternalId))
                .Select(ConvertItemToTrDocument);
            return new Tuple<IEnumerable<TransmittalTypes.PWTrFolder>, IEnumerable<TransmittalTypes.PWTrDocument>>(folderCollection, files);
        }

        /// <summary>
        /// Protected virtual, so a subclass can supply the outgoing package in place of the service
        /// call; the default logs and then asks the operation by Connect key and id.
        /// </summary>
        protected virtual BTSTypes.Operations.GetOutgoingPackageResponse GetOutgoingPackage(ILogContext logScope, PackageId transmittalUri)
        {
            logScope.Log("Client.Operations.GetOutgoingPackage ({0})", transmittalUri);
            return m_wsgClient.Operations.GetOutgoingPackage(transmittalUri.BentleyConnectKey, transmittalUri.Id);
        }

        /// <summary>
        /// Protected virtual, like the outgoing variant; the default logs and asks the
        /// incoming-package operation by Connect key and id.
        /// </summary>
        protected virtual BTSTypes.Operations.GetIncomingPackageResponse GetIncomingPackage(ILogContext logScope, PackageId transmittalUri)
        {
            logScope.Log("Client.Operations.GetIncomingPackage ({0})", transmittalUri);
            return m_wsgClient.Operations.GetIncomingPackage(transmittalUri.BentleyConnectKey, transmittalUri.Id);
        }

        /// <summary>
        /// Returns the standard validation parameters and resolves the ProjectWise project to its
        /// Connect project id and linked Guid. It then loads the submittal through the overload
        /// that takes the Connect key.
        /// </summary>
        public TransmittalTypes.PWTransmittal GetProjectAndSubmittalInfoByUri(
            ILogContext logScope,
            int projectId,
            PackageId transmittalUri,
            out TransmittalTypes.PWProjectInfo projectInfo,
            out Guid projectGuid,
            out TransmittalTypes.ValidationParameter[] validationParameters,
            bool isTemplate)
        {
            validationParameters = ProjectInfoTranslator.GetValidationParameters();
            var bcProjectId = GetExistingBcProjectId(projectId, out projectGuid);
            var package = GetProjectAndSubmittalInfoByUri(
                LogContextHelper.CreatePWProjectScope(logScope, "GetProjectAndSubmittalInfoByUri", projectId),
                bcProjectId, transmittalUri, out projectInfo, projectGuid, isTemplate);

            return package;
        }

        /// <summary>
        /// Loads an incoming package with its project. The package's own project record supplies
        /// only the id for AddMissingAttributes. projectInfo comes from the drafts project request
        /// for templates and from the minimal one otherwise, and a missing record on either side
        /// throws. For templates, the package may replace projectInfo.AttributeSet through the ref
        /// argument, and the merge runs with isNewVersion false.
        /// </summary>
        public TransmittalTypes.PWTransmittal GetProjectAndSubmittalInfoByUri(
            ILogContext logScope,
            string bentleyConnectKey,
            PackageId transmittalUri,
            out TransmittalTypes.PWProjectInfo projectInfo,
            Guid projectGuid,
            bool isTemplate)
        {
            projectInfo = null;
            var packageResponse = GetIncomingPackage(logScope, transmittalUri);
            var package = packageResponse.Package;

            if (package == null)
            {
                throw new Exception(Resources.ErrorPackageNotFound);
            }

            var pkg = new TransmittalTypes.PWIncomingTransmittal(bentleyConnectKey, package, CurrentUser);

            var packageProject = packageResponse.Project;
            if (packageProject == null)
            {
                throw new Exception(Resources.ErrorProjectNotFound);
            }

            var transmittalProject = isTemplate
                ? GetTransmittalProjectForDrafts(logScope, bentleyConnectKey)
                : GetMinimalTransmittalProject(logScope, bentleyConnectKey);

            if (transmittalProject == null)
            {
                throw new Exception(Resources.ErrorProjectNotFound);
            }

            projectInfo = ReadProjectInfo(logScope, transmittalProject, CurrentUser, projectGuid);
            AddMissingAttributes(logScope, projectInfo.ProjectWiseUri, packageProject.Id, projectInfo.LinkedProjectID, projectGuid);

            if (isTemplate)
            {
                pkg.MarkAsTemplate(ref projectInfo.AttributeSet);
            }

            MergeDraftWithProjectWise(pkg, false);

            return pkg;
        }

        /// <summary>
        /// Returns validation parameters, resolves the project, and loads the RFI through either
        /// the submittal path or the plain RFI overload, according to isSubmittal.
        /// </summary>
        public TransmittalTypes.PWRFI GetProjectAndRFIInfoByUri(
            ILogContext logScope,
            bool isSubmittal,
            int projectId,
            bool isForDraft,
            PackageId rfiUri,
            out TransmittalTypes.PWProjectInfo projectInfo,
            out Guid projectGuid,
            out TransmittalTypes.ValidationParameter[] validationParameters)
        {
            validationParameters = ProjectInfoTranslator.GetValidationParameters();
            var bcProjectId = GetExistingBcProjectId(projectId, out projectGuid);

            var pkg = isSubmittal
                ? GetProjectAndSubmittalRFIInfoByUri(LogContextHelper.CreatePWProjectScope(logScope, "GetProjectAndSubmittalRFIInfoByUri", projectId), bcProjectId, rfiUri, isForDraft, out projectInfo, projectGuid)
                : GetProjectAndRFIInfoByUri(LogContextHelper.CreatePWProjectScope(logScope, "GetProjectAndRFIInfoByUri", projectId), bcProjectId, isForDraft, rfiUri, out projectInfo, projectGuid);

            return pkg;
        }

        /// <summary>
        /// Loads an RFI package and its project in one batched call: both requests are added to a
        /// multiple-request scope and executed once before either response is read. Drafts use the
        /// drafts project request and others the minimal one. The result is built with the
        /// package's storage settings, the project's classifications, and whether a classification
        /// is required.
        /// </summary>
        public TransmittalTypes.PWRFI GetProjectAndRFIInfoByUri(
            ILogContext logScope,
            string bentleyConnectKey,
            bool isForDraft,
            PackageId rfiUri,
            out TransmittalTypes.PWProjectInfo projectInfo,
            Guid projectGuid)
        {
            projectInfo = null;
            var multi = logScope.StartMultipleRequestScope($"RFI {rfiUri} and Project {bentleyConnectKey}");
            var packageRequest = GetRFIPackage(m_wsgClient, rfiUri);
            multi.Add(packageRequest);
            var projectRequest = isForDraft
                ? GetTransmittalProjectForDraftsRequest(logScope, bentleyConnectKey)
                : GetMinimalTransmittalProjectRequest(logScope, bentleyConnectKey);
            multi.Add(projectRequest);

            multi.Execute(m_wsgClient);

            var package = packageRequest.GetResponseAsync().Result;

            if (package == null)
            {
                throw new Exception(Resources.ErrorPackageNotFound);
            }

            // SingleOrDefault gives null when no project came back, which throws below; more than
            // one match throws inside SingleOrDefault.
            var transmittalProject = projectRequest.GetResponseAsync().Result.SingleOrDefault();

            if (transmittalProject == null)
            {
                throw new Exception(Resources.ErrorProjectNotFound);
            }

            projectInfo = ReadProjectInfo(logScope, transmittalProject, CurrentUser, projectGuid);
            AddMissingAttributes(logScope, projectInfo.ProjectWiseUri, transmittalProject.Id, projectInfo.LinkedProjectID, projectGuid);

            return TransmittalTypes.PWRFI.From(
                bentleyConnectKey,
                logScope,
                package,
                CurrentUser,
                ProjectInfoTranslator.GetEbStorageSettings(m_wsgClient, logScope, bentleyConnectKey, package),
                transmittalProject.Classifications,
                transmittalProject.IsClassificationRequired);
        }

        /// <summary>
        /// Loads a submittal RFI. The package, its recipients and the project attributes are
        /// requested in one batch, and the recipients are attached to the package before it is
        /// converted. The RFI is built with no classifications and classification not required. A
        /// missing package or recipient list throws the package-not-found error.
        /// </summary>
        private TransmittalTypes.PWRFI GetSubmittalRFI(ILogContext logScope, PackageId rfiUri)
        {
            var packageRequest = GetSubmittalRFIPackage(m_wsgClient, rfiUri);
            var recipientsRequest = GetSubmittalRfiPackageRecipients(m_wsgClient, rfiUri);
            var projectRequest = ProjectInfoTranslator.GetProjectAttributesRequest(m_wsgClient, rfiUri.BentleyConnectKey);

            logScope.StartMultipleRequestScope("Get Package", new ICrudRequestMessage[] { packageRequest, recipientsRequest, projectRequest }).Execute(m_wsgClient);

            var package = packageRequest.GetResponseAsync().Result;
            var recipients = recipientsRequest.GetResponseAsync().Result;

            if (package == null || recipients == null)
            {
                throw new Exception(Resources.ErrorPackageNotFound);
            }

            package.PackageRecipients = recipients.ToArray();

            return TransmittalTypes.PWRFI.From(
                rfiUri.BentleyConnectKey,
                logScope,
                package,
                CurrentUser,
                ProjectInfoTranslator.GetEbStorageSettings(m_wsgClient, logScope, rfiUri.BentleyConnectKey, packageRequest.GetResponseAsync().Result),
                (string[])null,
                false);
        }

        #endregion
    }
}
