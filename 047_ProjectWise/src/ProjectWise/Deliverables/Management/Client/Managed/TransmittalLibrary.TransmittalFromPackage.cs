/*
 * Builds a Bentley transmittal description from a deliverables package id. The package is looked
 * up by its relative URL and client key, its outgoing-package metadata is read, and a second
 * request scoped by the BentleyConnect key returns its items and folders. Folders get small
 * integer ids that items and child folders refer to, and items become documents. The owner becomes
 * the requester and the responsible user the approver. A token, a temp path and a client key are
 * then built from a second lookup of the package, and everything comes back in one nested tuple.
 */
#region

using BRIRIBEX.Model.Enum;
using BTSTypes;
using BtsAudit;
using Newtonsoft.Json.Linq;
using ProjectWise.Deliverables.MassUploader;
using ProjectWise.Deliverables.Management.Client.Helpers;
using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
using ProjectWise.Deliverables.Management.Client.Managed.RefHealing;
using ProjectWise.Deliverables.Management.Client.Managed.RefHealing.ProjectWiseFileExport;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
using ProjectWise.Deliverables.Management.Client.TransmittalTypes;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Bentley.Bts.Utilities.AsyncBridge;
#endregion


namespace ProjectWise.Deliverables.Management.Client.Managed
{
    public partial class TransmittalLibrary
    {
        /// <summary>
        /// Create transmittal from the given package id.
        /// </summary>
        public Tuple<PWTransmittalType, PWTrDocument, PWTrFolder, PWTrUser, PWTrProject, PWTrAssociations, PWTransmittalToken, Tuple<PWTransmittalTempFilePath, PWPackageClientKey, string>> GetTransmittal(PackageId id)
        {
            // The cast to PackageClientId only succeeds when the runtime type of id is
            // PackageClientId; any other PackageId throws InvalidCastException before any request
            // is made.
            var outgoingPackage = m_wsgClient.Packages.GetById(ExternalIdHepler.GetRelativeUrl(id.IPackageId), ((PackageClientId)id).PackageClientKey);

            var allInternalPackageInfo = m_wsgClient.OutgoingPackages.GetAll(m => m.Id == id.InternalPackageId);
            // Only the first match of the InternalPackageId filter is used; it supplies the name,
            // version, owner, responsible user, project and category below.
            var internalPackageInfo = allInternalPackageInfo.FirstOrDefault();

            // The key scopes the items and folders request and is returned as the last element of
            // the innermost tuple.
            var bentleyConnectKey = m_wsgClient.GetClientConfiguration().BentleyConnectKey;
            
            // Numbering starts at 1 so that 0 can stand for a folder that is not in the map, as
            // getFolderIdFn returns.
            int nextFolderId = 1;
            Dictionary<Tuple<Guid, Guid>, int> folderIdMap;

            // The projection asks the service to include each item's origin file, file, package id
            // and folder id, and each folder's parent id and package id, which the mappings below
            // read.
            var request = m_wsgClient.OutgoingPackages.GetAllRequest(bentleyConnectKey, x => new
            {
                x.Id,
                items = x.Items.Select(i => new { i, i.OriginFile, i.File, package = i.Package.Id, i.Folder.Id }),
                folders = x.Folders.Select(i => new { i, i.ParentFolder.Id, package = i.Package.Id })
            }, x => x.Id == id.InternalPackageId);
            var allPackagesInfo = request.GetResponse().Data;
            var package = allPackagesInfo.FirstOrDefault();
            // Keys are (package id, folder id) pairs and values follow enumeration order, so three
            // folders get 1, 2 and 3; two folders with the same pair make ToDictionary throw
            // ArgumentException.
            folderIdMap = package.Folders.ToDictionary(f => new Tuple<Guid, Guid>(f.Package.Id, f.Id), f => nextFolderId++);
            // Any pair missing from the map resolves to 0, for example the parent of a top-level
            // folder.
            var getFolderIdFn = new Func<Guid, Guid, int>((parent, folder) => 
            {
                var p = new Tuple<Guid, Guid>(parent, folder);
                return folderIdMap.ContainsKey(p) ? folderIdMap[p] : 0;
            });

            // PwSequenceNo falls back to 0 when the origin file has no revision. An item whose
            // Type has the numeric value 2 becomes Revised and every other value Supplemental.
            var documentList = package.Items.Select(item => new PWTrDocument()
            {
                PwItemId = ProjectWise.Deliverables.Management.Client.Managed.Helpers.PWHelper.GetPWDocId(item.ExternalId, null),
                PwSequenceNo = item.OriginFile.Revision ?? 0,
                Id = item.Id,
                Name = item.Name,
                FileId = Guid.Empty,
                FileName = item.File.Name,
                FileUri = item.File.Url,
                FolderId = getFolderIdFn(item.Package.Id, item.Folder.Id),
                DocumentType = (int)item.Type == 2 ? PWTrDocType.Revised : PWTrDocType.Supplemental,
                ChangedState = ChangedDocumentState.Unknown,
            }).ToList();

            // The folder's own id is indexed directly because every folder in this list was added
            // to folderIdMap above; only the parent goes through the 0 fallback.
            var folderList = package.Folders.Select(f => new PWTrFolder()
            {
                Id = folderIdMap[new Tuple<Guid, Guid>(f.Package.Id, f.Id)],
                Name = f.Name,
                ParentId = getFolderIdFn(f.Package.Id, f.ParentFolder.Id)
            }).ToList();

            var userInfo = internalPackageInfo.ResponsibleBts;
            var transmittalType = PWTransmittalType.Bentley;
            // The object starts out Inactive, with an InProgress version whose number is the
            // package's VersionIndex. A null category path gives an empty id list and a null
            // project gives a default id and an empty name. FullName joins first and last name
            // with one space, so "Ann" and "Lee" give "Ann Lee".
            var transmittalObj = new PWTransmittalType()
            {
                PackageId = id,
                PackageVersion = new PWTrVersion()
                {
                    VersionNo = internalPackageInfo.VersionIndex,
                    PackageState = PWTrPackageState.InProgress
                },
                Path = outgoingPackage.AbsoluteUrl,
                Status = PWTransmittalStatus.Inactive,
                Type = (int)transmittalType,
                Name = internalPackageInfo.Name,
               
                Project = new PWTrProject()
                {
                    CategoryPathId = internalPackageInfo.CategoryPath == null ? new List<int>() : ExtractCategoryIds(internalPackageInfo.CategoryPath.IdPath),
                    Description = string.Empty,
                    Id = (internalPackageInfo.Project == null) ? default : internalPackageInfo.Project.Id,
                    Name = (internalPackageInfo.Project == null) ? "" : internalPackageInfo.Project.Name,
                    Status = PWProjectState.Active
                },

                RequestedBy = new PWTrUser()
                {
                    Id = internalPackageInfo.OwnerBts.Id,
                    IdType = PWTrUserIdType.ActiveDirectory,
                    Type = internalPackageInfo.OwnerBts.Type,
                    Role = "Requestor",
                    FirstName = internalPackageInfo.OwnerBts.FirstName,
                    LastName = internalPackageInfo.OwnerBts.LastName,
                    FullName = internalPackageInfo.OwnerBts.FirstName + " " + internalPackageInfo.OwnerBts.LastName,
                    Email = internalPackageInfo.OwnerBts.Email,
                    CompanyName = internalPackageInfo.OwnerBts.Company.Name,
                    CantactNumber = internalPackageInfo.OwnerBts.PhoneNumber,
                    CantactType = TransmittalHelper.GetContactType(internalPackageInfo.OwnerBts.Company.Type),
                },
                Message = "Package Reviewd and Requested",
                RequestedOn = internalPackageInfo.LastChange.ToUniversalTime()
            };

            transmittalObj.Authority = new PWStatusInfo();
            // The approver mirrors the requester block but reads the responsible user through
            // userInfo, which is the same ResponsibleBts object.
            transmittalObj.Authority.User = new PWTrUser()
            {
                Id = internalPackageInfo.ResponsibleBts.Id,
                IdType = PWTrUserIdType.ActiveDirectory,
                Type = internalPackageInfo.ResponsibleBts.Type,
                Role = "Approver",
                FirstName = userInfo.FirstName,
                LastName = userInfo.LastName,
                FullName = userInfo.FirstName + " " + userInfo.LastName,
                Email = userInfo.Email,
                CompanyName = userInfo.Company.Name,
                CantactNumber = userInfo.PhoneNumber,
                CantactType = TransmittalHelper.GetContactType(userInfo.Company.Type),
            };

            transmittalObj.Authority.Action = PWTransmittalAction.Approval;
            // AuthorizedOn and RequestedOn both come from LastChange converted to UTC, so they
            // hold the same instant.
            transmittalObj.AuthorizedOn = internalPackageInfo.LastChange.ToUniversalTime();

            var token = new PWTransmittalToken(transmittalObj.PackageId, PWTransmittalType.Bentley);
            IPackage package1 = m_wsgClient.Packages.GetById(ExternalIdHepler.GetRelativeUrl(token.IPackageId), token.PackageClientKey);
            // The fetched package's Id is appended after a hyphen, so token "T" and package id G
            // give "T-G".
            token.Token = token.Token + "-" + package1.Id.ToString();

            var path = new PWTransmittalTempFilePath(transmittalObj.PackageId, PWTransmittalType.Bentley)
            {
                Path = System.IO.Path.GetTempPath()
            };

            var clientKey = PWPackageClientKey.Create(package1.Id, package1.ClientKey);

            // The plain Tuple holds seven items plus a nested rest tuple, which carries the temp
            // path, client key and BentleyConnect key. The document and folder slots get only the
            // first entry of each list, or null when the list is empty, and the associations slot
            // is always null.
            return new Tuple<PWTransmittalType, PWTrDocument, PWTrFolder, PWTrUser, PWTrProject, PWTrAssociations, PWTransmittalToken, Tuple<PWTransmittalTempFilePath, PWPackageClientKey, string>>(transmittalObj, documentList.FirstOrDefault(), folderList.FirstOrDefault(), transmittalObj.RequestedBy, transmittalObj.Project, null, token, new Tuple<PWTransmittalTempFilePath, PWPackageClientKey, string>(path, clientKey, bentleyConnectKey));
        }
    }
}
