/*
 * Describes the columns of a transmittal view. Convert maps an attribute data type to a column
 * data type and reports through its out parameter which EB kind, if any, the column holds. The
 * three CollectViewDataColumns overloads accept attribute templates from different service types
 * and turn each into a column with TransmittalPWAttribute.CreateAttribute, keeping the templates'
 * order.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    using BRIRIBEX.Model.Enum;
    using BTSTypes.Operation.GetIncomingPackage;
    using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using GetOutgoingPackageBTS = BTSTypes.Operation.GetOutgoingPackage;

    public class PWTransmittalViewData
    {
        public TransmittalPWAttribute[] Columns;

        public static PWViewColumnDataType Convert(AttributeDataType dataType, out PWRFIAttributeRole role)
        {
            // Set first because an out parameter must be assigned on every path, including the
            // scalar cases that leave it Default.
            role = PWRFIAttributeRole.Default;

            switch (dataType)
            {
                case AttributeDataType.Boolean:
                    return PWViewColumnDataType.Boolean;
                case AttributeDataType.DateTime:
                    return PWViewColumnDataType.DateTime;
                case AttributeDataType.Decimal:
                    return PWViewColumnDataType.Decimal;
                case AttributeDataType.Integer:
                    return PWViewColumnDataType.Integer;
                case AttributeDataType.Text:
                    return PWViewColumnDataType.String;
                case AttributeDataType.FileSize:
                    return PWViewColumnDataType.IntegerSizeInBytes;

                // All four EB types become IdArray columns, and role is what tells them apart.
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
            }

            // Any data type not listed falls back to a String column with the Default role instead
            // of failing.
            return PWViewColumnDataType.String;
        }

        public static PWTransmittalViewData CollectViewDataColumns(IEnumerable<PackageItemAttributeTemplateInfo> attributeTemplates)
        {
            // ToArray runs CreateAttribute once per template during this call, so Columns does not
            // change if the source changes later. An empty sequence gives an empty array, and a
            // null one makes Select throw ArgumentNullException.
            var viewData = new PWTransmittalViewData
            {
                Columns = attributeTemplates.Select(TransmittalPWAttribute.CreateAttribute).ToArray(),
            };

            return viewData;
        }
        public static PWTransmittalViewData CollectViewDataColumns(IEnumerable<GetOutgoingPackageBTS.PackageItemAttributeTemplateInfo> attributeTemplates)
        {
            // Same as above for outgoing-package templates; the overload is chosen by the element
            // type of the sequence passed.
            var viewData = new PWTransmittalViewData
            {
                Columns = attributeTemplates.Select(TransmittalPWAttribute.CreateAttribute).ToArray(),
            };

            return viewData;
        }

        public static PWTransmittalViewData CollectViewDataColumns(IEnumerable<BTSTypes.OutgoingPackageItemAttributeTemplate> attributeTemplates)
        {
            // Same again for OutgoingPackageItemAttributeTemplate sequences.
            var viewData = new PWTransmittalViewData
            {
                Columns = attributeTemplates.Select(TransmittalPWAttribute.CreateAttribute).ToArray(),
            };

            return viewData;
        }
    }
}
