/*
 * Maps service attribute templates and package items into gateway view types. Convert turns a
 * service attribute data type into a view column type plus a role. The three
 * CollectViewDataColumns overloads each take a different template type and return one column per
 * template via TransmittalPWAttribute.CreateAttribute. PWTrDocument holds one document row with
 * file details, folder id, type and change state. It can also be built from an
 * OutgoingPackageItem.
 */
using System.Collections.Generic;
using System.Linq;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Operation.GetIncomingPackage;
using Bentley.Deliverables.Login;

namespace Bentley.Deliverables.Gateway.TransmittalTypes {
    public class PWTransmittalViewData {
        public TransmittalPWAttribute[] Columns;

        /// <summary>
        /// role is always assigned. It stays Default except for the four EB types, which all become
        /// IdArray and differ only by role. Double maps to Decimal, FileSize to IntegerSizeInBytes,
        /// and any unlisted type falls back to String.
        /// </summary>
        public static PWViewColumnDataType Convert(AttributeDataType dataType, out PWRFIAttributeRole role) {
            role = PWRFIAttributeRole.Default;
            switch (dataType) {
                case AttributeDataType.Boolean:
                    return PWViewColumnDataType.Boolean;
                case AttributeDataType.DateTime:
                    return PWViewColumnDataType.DateTime;
                case AttributeDataType.Double:
                    return PWViewColumnDataType.Decimal;
                case AttributeDataType.Integer:
                    return PWViewColumnDataType.Integer;
                case AttributeDataType.String:
                    return PWViewColumnDataType.String;
                case AttributeDataType.FileSize:
                    return PWViewColumnDataType.IntegerSizeInBytes;
                case AttributeDataType.EBDocument:
                    role = PWRFIAttributeRole.EBDocument;
                    return PWViewColumnDataType.IdArray;
                case AttributeDataType.EBLocation:
                    role = PWRFIAttributeRole.EBLocation;
                    return PWViewColumnDataType.IdArray;
                case AttributeDataType.EBProject:
                    role = PWRFIAttributeRole.EBProject;
                    return PWViewColumnDataType.IdArray;
                case AttributeDataType.EBTag:
                    role = PWRFIAttributeRole.EBTag;
                    return PWViewColumnDataType.IdArray;
                default:
                    return PWViewColumnDataType.String;
            }
        }

        #region Collect View Data
        public static PWTransmittalViewData CollectViewDataColumns(
                IEnumerable<PackageItemAttributeTemplateInfo> attributeTemplates) {
            // ToArray copies eagerly, so Columns keeps the template order and an empty input gives
            // an empty array.
            return new PWTransmittalViewData {
                    Columns = attributeTemplates
                        .Select(TransmittalPWAttribute.CreateAttribute)
                        .ToArray()
                };
        }
        public static PWTransmittalViewData CollectViewDataColumns(
                IEnumerable<BTSTypes.Operation.GetDraft.PackageItemAttributeTemplateInfo> attributeTemplates) {
            return new PWTransmittalViewData {
                    Columns = attributeTemplates
                        .Select(TransmittalPWAttribute.CreateAttribute)
                        .ToArray()
                };
        }
        public static PWTransmittalViewData CollectViewDataColumns(
                IEnumerable<OutgoingPackageItemAttributeTemplate> attributeTemplates) {
            return new PWTransmittalViewData {
                    Columns = attributeTemplates
                        .Select(TransmittalPWAttribute.CreateAttribute)
                        .ToArray()
                };
        }

        #endregion
    }

    public class PWTrDocument : IGuidObject {
        public System.Guid Id { get; set; }
        public System.Guid PwItemId;
        public System.Guid BindingId;
        public string Name;
        public System.Guid FileId;
        public string FileName;
        public string FileUri;
        public long FileSize;
        public int FolderId;
        public PWTrDocType DocumentType;
        public PWTrDocumentAttribute[] DisplayValues;
        public bool IsMissing;
        public bool IsRefMaster;
        public bool IsForwarded;
        public bool HasChanges;
        public ChangedDocumentState ChangedState;

        /// <summary>
        /// Stays -1 when the parameterless constructor is used.
        /// </summary>
        public int PwSequenceNo = -1;

        public PWTrDocument()
        {
        }

        // A document of an earlier version of the package (documents gathered from related versions).
        public PWTrDocument(OutgoingPackageItem item)
        {
            Id = item.Id;
            // With no File, null bindings are passed and only ExternalId is available to the
            // helper.
            PwItemId = Helpers.PWHelper.GetPWDocId(item.ExternalId, item.File?.Bindings);
            PwSequenceNo = Helpers.PWHelper.GetPWDocSequence(item.File?.Bindings);
            Name = item.Name;
            // A null File leaves Guid.Empty, a null name and URI, and size 0.
            FileId = item.File?.Id ?? System.Guid.Empty;
            FileName = item.File?.Name;
            FileUri = item.File?.Url;
            FileSize = item.File?.Size ?? 0;
            // Any item type other than Document is treated as a reference.
            DocumentType = item.Type == PackageItemType.Document ? PWTrDocType.Regular : PWTrDocType.Reference;
            // Change state is not known from the item alone, so it starts as Unknown.
            ChangedState = ChangedDocumentState.Unknown;
        }
    }
}
