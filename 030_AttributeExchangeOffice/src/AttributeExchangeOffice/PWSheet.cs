/*
 * Keeps ProjectWise attribute values in a hidden worksheet of a ClosedXML workbook. Each attribute
 * gets one row, and its value cell is bound to a workbook name built from the attribute name.
 * Initialize must run first to attach the workbook; with update set, it rebuilds the sheet and
 * drops every name with the PW. prefix. SetValue then finds the value cell by name or claims the
 * next free row, fills the name, type and category columns, checks the value against its type and
 * writes it. GetAttributes walks the same names back and rebuilds each attribute from its row,
 * turning the stored type text back into an AttributeType.
 */
using Interop.AttributeExchangeOffice;
using Bentley.ProjectWise.Logging.Managed;
using ClosedXML.Excel;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace AttributeExchangeOffice
{
    /// <summary>
    /// Holds the logger name that PWSheet passes as the first argument to each Log call.
    /// </summary>
    internal static class LOGGER
    {
        public const String NAME = "pwise.integrations.AttributeExchange.Office";
    }

    /// <summary>
    /// Owns the attribute sheet layout: column A holds the ProjectWise name, B the workbook name, C
    /// the value, D the type text and E the category, with headers in row 1.
    /// </summary>
    class PWSheet
    {
        private const String PW_ATTRIBUTES_SHEET_NAME = "#PW.Attributes";
        /// <summary>
        /// This prefix marks the names created here, and it is also the test for which names are
        /// deleted on rebuild and read back by GetAttributes.
        /// </summary>
        private const String PW_NAMEDRANGE_PREFIX = "PW.";
        private const int TOP_ROW_INDEX = 1;
        private const String COLUMN_PW_NAME = "A";
        private const String COLUMN_EXCEL_NAME = "B";
        private const String COLUMN_NAMED_VALUE = "C";
        private const String COLUMN_PW_TYPE = "D";
        private const String COLUMN_CATEGORY = "E";

        public PWSheet() { }

        private XLWorkbook _document = null;
        private IXLWorksheet _sheet = null;
        /// <summary>
        /// Next row that SetValue claims for an unseen attribute; it starts at 2, just under the
        /// headers, and only grows within this instance.
        /// </summary>
        private int _rowIndex = TOP_ROW_INDEX + 1;

        /// <summary>
        /// Must be called before any other member, since each one reads _document; passing update
        /// as true discards any existing attribute sheet and its prefixed names.
        /// </summary>
        internal void Initialize(XLWorkbook document, bool update)
        {
            _document = document;
            if (update)
                CreateAttributesSheet();
        }

        /// <summary>
        /// Autofits columns A through E, and does nothing when the workbook has no attribute sheet.
        /// </summary>
        internal void AdjustContent()
        {
            if (AttributesSheet != null)
                AttributesSheet.Columns(COLUMN_PW_NAME, COLUMN_CATEGORY).AdjustToContents();
        }

        private void CreateAttributesSheet()
        {
            IXLWorksheet sheet = null;
            // The out value stays null when no sheet of that name exists, so only an existing
            // sheet is deleted.
            _document.TryGetWorksheet(PW_ATTRIBUTES_SHEET_NAME, out sheet);
            if (sheet != null)
                sheet.Delete();
            // Iterates a copied list so that deleting names does not change the collection being
            // enumerated.
            foreach (IXLDefinedName r in _document.NamedRanges.ToList())
            {
                if (r.Name.StartsWith(PW_NAMEDRANGE_PREFIX))
                    _document.NamedRanges.Delete(r.Name);
            }

            // The new sheet gets fixed column alignments and bold, centred headers in row 1, and
            // is hidden at the end.
            sheet = _document.AddWorksheet(PW_ATTRIBUTES_SHEET_NAME);
            sheet.Column(COLUMN_PW_NAME).Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Left;
            sheet.Column(COLUMN_EXCEL_NAME).Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Left;
            sheet.Column(COLUMN_NAMED_VALUE).Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Right;
            sheet.Column(COLUMN_PW_TYPE).Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center;
            sheet.Column(COLUMN_CATEGORY).Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Left;

            sheet.Cell(GetCellName(COLUMN_PW_NAME, TOP_ROW_INDEX)).Value = "ProjectWise name";
            sheet.Cell(GetCellName(COLUMN_PW_NAME, TOP_ROW_INDEX)).Style.Font.SetBold(true);
            sheet.Cell(GetCellName(COLUMN_PW_NAME, TOP_ROW_INDEX)).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Center);
            sheet.Cell(GetCellName(COLUMN_EXCEL_NAME, TOP_ROW_INDEX)).Value = "Excel name";
            sheet.Cell(GetCellName(COLUMN_EXCEL_NAME, TOP_ROW_INDEX)).Style.Font.SetBold(true);
            sheet.Cell(GetCellName(COLUMN_EXCEL_NAME, TOP_ROW_INDEX)).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Center);
            sheet.Cell(GetCellName(COLUMN_NAMED_VALUE, TOP_ROW_INDEX)).Value = "Named value";
            sheet.Cell(GetCellName(COLUMN_NAMED_VALUE, TOP_ROW_INDEX)).Style.Font.SetBold(true);
            sheet.Cell(GetCellName(COLUMN_NAMED_VALUE, TOP_ROW_INDEX)).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Center);
            sheet.Cell(GetCellName(COLUMN_PW_TYPE, TOP_ROW_INDEX)).Value = "ProjectWise type";
            sheet.Cell(GetCellName(COLUMN_PW_TYPE, TOP_ROW_INDEX)).Style.Font.SetBold(true);
            sheet.Cell(GetCellName(COLUMN_PW_TYPE, TOP_ROW_INDEX)).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Center);
            sheet.Cell(GetCellName(COLUMN_CATEGORY, TOP_ROW_INDEX)).Value = "Category";
            sheet.Cell(GetCellName(COLUMN_CATEGORY, TOP_ROW_INDEX)).Style.Font.SetBold(true);
            sheet.Cell(GetCellName(COLUMN_CATEGORY, TOP_ROW_INDEX)).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Center);
            sheet.Hide();
        }

        /// <summary>
        /// Joins a column letter and a row number into an A1 address; for example, C and 2 give C2.
        /// </summary>
        private String GetCellName(String columnName, int rowIndex)
        {
            return String.Format(columnName + "{0}", rowIndex);
        }

        /// <summary>
        /// Looks the sheet up by name and caches it once found; while the sheet is missing, each
        /// access repeats the lookup and returns null.
        /// </summary>
        private IXLWorksheet AttributesSheet
        {
            get
            {
                if (_sheet != null)
                    return _sheet;

                _document.TryGetWorksheet(PW_ATTRIBUTES_SHEET_NAME, out _sheet);
                return _sheet;
            }
        }

        /// <summary>
        /// Replaces each character outside A-Z, a-z and 0-9 with an underscore, so Doc Title-1
        /// becomes PW.Doc_Title_1. Names that differ only in such characters, like a b and a-b,
        /// share one cell.
        /// </summary>
        private String ToExcelName(String attributeName)
        {
            Regex regex = new Regex("[^A-Za-z0-9]");
            return PW_NAMEDRANGE_PREFIX + regex.Replace(attributeName, "_");
        }

        /// <summary>
        /// Collapses the four numeric attribute kinds to Number, and maps anything not listed to
        /// Text.
        /// </summary>
        private XLDataType GetDataType(AttributeType attribType)
        {
            switch (attribType)
            {
                case AttributeType.AttributeTypeBoolean:
                    return XLDataType.Boolean;
                case AttributeType.AttributeTypeDate:
                    return XLDataType.DateTime;
                case AttributeType.AttributeTypeDouble:
                case AttributeType.AttributeTypeFloat:
                case AttributeType.AttributeTypeInt:
                case AttributeType.AttributeTypeLong:
                    return XLDataType.Number;
                default:
                    return XLDataType.Text;
            }
        }

        private String GetAttributeTypeMoniker(AttributeType attribType)
        {
            switch (attribType)
            {
                case AttributeType.AttributeTypeBoolean:
                    return "Boolean";
                case AttributeType.AttributeTypeDate:
                    return "Date";
                case AttributeType.AttributeTypeDouble:
                    return "Double";
                case AttributeType.AttributeTypeFloat:
                    return "Float";
                case AttributeType.AttributeTypeInt:
                    return "Int";
                case AttributeType.AttributeTypeLong:
                    return "Long";
                default:
                    return "String";
            }
        }

        /// <summary>
        /// Compares in lower case, so Int and INT both give AttributeTypeInt; unrecognised or empty
        /// text falls back to AttributeTypeString.
        /// </summary>
        private AttributeType GetAttributeType(String attributeTypeMoniker)
        {
            String type = attributeTypeMoniker.ToLower();
            if (type.Equals("boolean"))
                return AttributeType.AttributeTypeBoolean;
            if (type.Equals("date"))
                return AttributeType.AttributeTypeDate;
            if (type.Equals("double"))
                return AttributeType.AttributeTypeDouble;
            if (type.Equals("float"))
                return AttributeType.AttributeTypeFloat;
            if (type.Equals("int"))
                return AttributeType.AttributeTypeInt;
            if (type.Equals("long"))
                return AttributeType.AttributeTypeLong;

            return AttributeType.AttributeTypeString;
        }

        /// <summary>
        /// Tests convertibility by attempting the conversion and discarding the result; any
        /// exception gives false. So 3000000000 fails the Int check by overflow and 3.5 fails it by
        /// format. Null or empty text always passes, as do String and any type not listed.
        /// </summary>
        private bool CheckAttributeValue(Object attributeValue, AttributeType attribType)
        {
            try
            {
                if( attributeValue == null )
                    return true;
                if (String.IsNullOrEmpty(attributeValue.ToString()))
                    return true;
                switch(attribType)
                {
                    case AttributeType.AttributeTypeBoolean:
                        {
                            Boolean d = Convert.ToBoolean(attributeValue);
                        }
                        break;
                    case AttributeType.AttributeTypeDate:
                        {
                            DateTime d = Convert.ToDateTime(attributeValue);
                        }
                        break;
                    case AttributeType.AttributeTypeDouble:
                        {
                            double d = Convert.ToDouble(attributeValue);
                        }
                        break;
                    case AttributeType.AttributeTypeFloat:
                        {
                            // Unlike the other numeric cases, which parse with the current
                            // culture, float parsing uses the invariant culture.
                            float f = float.Parse(attributeValue.ToString(), CultureInfo.InvariantCulture);
                        }
                        break;
                    case AttributeType.AttributeTypeInt:
                        {
                            Int32 d = Convert.ToInt32(attributeValue);
                        }
                        break;
                    case AttributeType.AttributeTypeLong:
                        {
                            Int64 d = Convert.ToInt64(attributeValue);
                        }
                        break;
                    case AttributeType.AttributeTypeString:
                        {
                            String d = Convert.ToString(attributeValue);
                        }
                        break;
                }
            }
            catch (Exception) { return false; }
            return true;
        }

        /// <summary>
        /// Returns false when the sheet is missing, the name cannot be bound or the value fails its
        /// type check; otherwise it returns true.
        /// </summary>
        internal bool SetValue(String className, String attributeName, XLCellValue attributeValue, AttributeType attribType)
        {
            if (AttributesSheet == null)
            {
                Log.Warning(LOGGER.NAME, this, "Ignore assigning attribute value " + attributeName + " because attributes sheet does not exist");
                return false;
            }
            String excelRangeName = ToExcelName(attributeName);
            // A null cell is treated as meaning that no row exists yet for this name.
            IXLCell cell = AttributesSheet.Cell(excelRangeName);
            if (cell == null)
            {
                // A new attribute takes column C of the next free row, and that cell is bound to
                // the name before the rest of the row is filled.
                cell = AttributesSheet.Cell(GetCellName(COLUMN_NAMED_VALUE, _rowIndex));
                if( cell.AddToNamed(excelRangeName) == null)
                    return false;
                AttributesSheet.Cell(GetCellName(COLUMN_PW_NAME, _rowIndex)).Value = attributeName;
                AttributesSheet.Cell(GetCellName(COLUMN_PW_TYPE, _rowIndex)).Value = GetAttributeTypeMoniker(attribType);
                AttributesSheet.Cell(GetCellName(COLUMN_EXCEL_NAME, _rowIndex)).Value = excelRangeName;
                AttributesSheet.Cell(GetCellName(COLUMN_CATEGORY, _rowIndex)).Value = className;
                // The counter advances only after a new row is written, so a second call for the
                // same name reuses the cell found by name.
                _rowIndex++;
            }
            // A blank value clears the cell and skips the type check.
            if (attributeValue.IsBlank)
                cell.Value = String.Empty;
            else
            {
                // Validation sees only the text form of the value, while the cell then receives
                // the original typed value.
                if( CheckAttributeValue(attributeValue.ToString(), attribType) == false )
                {
                    Log.Error(LOGGER.NAME, this, "Ignore assigning attribute value " + attributeName + " because its value is not appropriate: "  + attributeValue.ToString());
                    return false;
                }
                cell.Value = attributeValue;
            }
            return true;
        }

        /// <summary>
        /// Returns an empty list when the sheet is missing. Otherwise it returns one entry per name
        /// that has the prefix and points into the attribute sheet, in the order the workbook lists
        /// its names.
        /// </summary>
        internal List<DocumentAttributeValue> GetAttributes()
        {
            List<DocumentAttributeValue> attributes = new List<DocumentAttributeValue>(0);
            if (AttributesSheet == null)
                return attributes;
            foreach (IXLDefinedName nr in _document.NamedRanges)
            {
                // The reference test expects the quoted sheet name at the start, as in
                // '#PW.Attributes'!$C$2, so a prefixed name pointing at another sheet is skipped.
                if ( nr.Name.StartsWith(PW_NAMEDRANGE_PREFIX) && nr.RefersTo.StartsWith("\'" + PW_ATTRIBUTES_SHEET_NAME) )
                {
                    // The named cell gives the row, and the name, category and type are read from
                    // columns A, E and D of that row.
                    IXLCell cell = AttributesSheet.Cell(nr.Name);
                    attributes.Add(new DocumentAttributeValue(
                        AttributesSheet.Cell(GetCellName(COLUMN_PW_NAME, cell.Address.RowNumber)).Value.ToString(),
                        AttributesSheet.Cell(GetCellName(COLUMN_CATEGORY, cell.Address.RowNumber)).Value.ToString(),
                        GetAttributeType(AttributesSheet.Cell(GetCellName(COLUMN_PW_TYPE, cell.Address.RowNumber)).Value.ToString()),
                        cell.Value
                    ));
                }
            }

            return attributes;
        }
    }
}
