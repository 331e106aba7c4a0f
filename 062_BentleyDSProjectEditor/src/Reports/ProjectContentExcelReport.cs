using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

using CivilDataShortcut;
using System.Windows.Controls;

namespace Bentley.DSProjectEditor.Reports
{
    public class ProjectContentExcelReport : ExcelReportBase
    {
        #region Public Properties

        public IEnumerable<ProjectViewModel> Projects { get; set; }

        #endregion
        #region Protected methods

        /// <summary>
        /// Lists every data shortcut of a set of projects in one worksheet: a header of six
        /// localized titles, followed by one row per shortcut. Projects are ordered by name, and
        /// the shortcuts inside each project by type and then by name, so rows are grouped by
        /// project and then by type. Each row holds the project name, the type text, the shortcut
        /// name, the moniker for the shortcut's reference id, the bare file name and an association
        /// flag. Projects must be assigned before GenerateReport runs.
        /// </summary>
        protected override void GenerateReport(SpreadsheetDocument doc)
        {
            SheetData sheetData;
            var worksheetPart = CreateWorksheetPart(doc, Localisation.Project_Content_Report, out sheetData);
              
            // The six widths match the six header columns in order.
            SetColumnWidth(worksheetPart.Worksheet, 1, 20);
            SetColumnWidth(worksheetPart.Worksheet, 2, 20);
            SetColumnWidth(worksheetPart.Worksheet, 3, 40);
            SetColumnWidth(worksheetPart.Worksheet, 4, 70);
            SetColumnWidth(worksheetPart.Worksheet, 5, 40);
            SetColumnWidth(worksheetPart.Worksheet, 6, 20);
            // A single counter runs across all projects, so row numbers continue without gaps from
            // one project to the next after the header in row 1.
            uint n = 1;
            var headerRow = new Row() {RowIndex = n++ };
            sheetData.Append(headerRow);
            foreach (string s in new String[] { 
                Localisation.Project_Name, 
                Localisation.Data_Shortcut_Type, 
                Localisation.Data_Shortcut_Name, 
                Localisation.Source_DWG,
                Localisation.SrcDocName,
                Localisation.IsAssociated })
            {
                var headerCell = new Cell()
                {
                    DataType = CellValues.String,
                    CellValue = new CellValue(s),
                    StyleIndex=7
                };
                headerRow.AppendChild(headerCell);
            }
           
            var converter= new DatashortcutTypeToStringConverter();
                
            // For example, project "B" with two shortcuts and project "A" with one produce A in
            // row 2 and B in rows 3 and 4.
            foreach (var project in this.Projects.OrderBy(p=> p.Project.Name))
            {
                foreach (var ds in project.Project.Items.OrderBy(ds=>ds.Type).ThenBy(ds=>ds.Name))
                {
                    var projectRow = new Row() { RowIndex = n++ };
                    sheetData.Append(projectRow);
                    projectRow.AppendChild(new Cell()
                    {
                        DataType = CellValues.String,
                        CellValue = new CellValue(project.Project.Name),
                        StyleIndex =6
                    });
                    projectRow.AppendChild(new Cell()
                    {
                        DataType = CellValues.String,
                        CellValue = new CellValue(converter.Convert(ds.Type, null, null, null) as string),
                        StyleIndex = 6
                    });
                    projectRow.AppendChild(new Cell()
                    {
                        DataType = CellValues.String,
                        CellValue = new CellValue(ds.Name),
                        StyleIndex = 6
                    });
                    projectRow.AppendChild(new Cell()
                    {
                        DataType = CellValues.String,
                        CellValue = new CellValue(project.GetMoniker(ds.ReferenceODMAID)),
                        StyleIndex = 6
                    });
                    projectRow.AppendChild(new Cell()
                    {
                        DataType = CellValues.String,
                        CellValue = new CellValue(Path.GetFileName(ds.Filename)),
                        StyleIndex = 6
                    });
                    // A null or empty reference id leaves the flag false and skips the lookup in
                    // AssociatedDocumentOdmaids.
                    bool isAssociated = false;
                    if (!string.IsNullOrEmpty(ds.ReferenceODMAID))
                    {
                        isAssociated = project.AssociatedDocumentOdmaids.Contains(ds.ReferenceODMAID);
                    }
                    projectRow.AppendChild(new Cell()
                    {
                        DataType = CellValues.String,
                        CellValue = new CellValue(String.Format("{0}", isAssociated)),
                        StyleIndex = 6
                    });
                }
            }
        }

        #endregion
    }
}
