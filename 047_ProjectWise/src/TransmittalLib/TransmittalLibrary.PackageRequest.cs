/*
 * Builds the request for one outgoing package from a repository, along with related data such as
 * attributes, purpose template responses, folders, items, cover letter details, and the accounts
 * of the users who issued, created, modified or recalled it. The method only builds and returns
 * the request message; nothing here reads a result.
 */
using System.Linq;
using System.Linq.Expressions;
using WSGSharp;
using System.IO;
using BentleyConnectLogger;
using BTSTypes;
using ComponentHM;
using Newtonsoft.Json;
using TransmittalLib.Properties;
using BRIRIBEX.Model.Enum;
using TransmittalLib.IndexIntegrationSchema.MethodArgsUtility;
using TransmittalLib.IndexIntegrationSchema.MethodArgsUtility.SDK;
using TransmittalLib.FileIntegrationSchema.MethodArgsUtility.BatchSelectionArgsSchema;
using WSGSharp.DeliverablesManagement.Client.v2211736.RequestClasses;
using WITSLib.WSG.SDK.DataAccessClass.ActionActuator;
using WITSLib.WSG.SDK.DataAccessClass;
using BentleyConnect.SDK;
using BRIRIBEX.Model.Type;

namespace TransmittalLib
{
    //=================== packageWSG Utility functions =================
    public partial class TransmittalLibrary
    {
        /// <summary>
        /// The package is addressed by the two parts of id, BentleyConnectKey and Id. The lambda
        /// names the package plus nested anonymous objects for each related member. For
        /// collections, Select names per-element data: each folder with its parent's Id, each
        /// attribute template with its attributes, and each item with its file, origin file,
        /// external id, attributes with their template Id, and folder Id. For several related
        /// records only the Id, Account or a few file fields are named, not the whole object.
        /// </summary>
        public static WSGSharp.ISingleItemRequestMessage<BTSTypes.OutgoingPackage>
        GetPackage(BTSTypes.Repository repo, PackageId id) => repo.OutgoingPackages
            .GetRequest(id.BentleyConnectKey, id.Id, x => new
            {
                x,
                x.Attributes,
                PurposeTemplate = new { x.PurposeTemplate, x.PurposeTemplate.Responses },
                x.PossibleResponses,
                IssuedBy = new { x.IssuedBy.Account },
                CreatedBy = new { x.CreatedBy.Account },
                x.CreatedDate,
                LastModifiedBy = new { x.LastModifiedBy.Account },
                x.LastModifiedDate,
                RecalledBy = x.RecalledBy.Account,
                Folders = x.Folders.Select(
                    f => new { f, ParentFolder = new { f.ParentFolder.Id } }
                ),
                ItemAttributesTemplates = x.PackageItemAttributeTemplates.Select(
                    at => new { at, at.Attributes }
                ),
                Items = x.Items.Select(
                    i => new
                    {
                        i,
                        i.File,
                        i.OriginFile,
                        i.ExternalId,
                        Attr = i.Attributes.Select(a => new { a, a.PackageItemAttributeTemplate.Id }),
                        Folder = new { i.Folder.Id }
                    }
                ),
                CoverLetterTemplate = new
                {
                    x.CoverLetterTemplate.Id,
                    File = new
                    {
                        x.CoverLetterTemplate.File.Id,
                        x.CoverLetterTemplate.File.SourceType,
                        x.CoverLetterTemplate.File.Name,
                        x.CoverLetterTemplate.File.Url
                    }
                },
                x.CoverLetterFile,
                x.DocumentsFile,
                x.SentForReviewBy,
                x.SentForReviewTo,
                x.DxMatrixRow.Id,
                x.DxMatrixRow.Matrix.File.Name
            });
    }
}
