/*
 * Writes the project's issue list into a single worksheet: a header row of four localized titles,
 * followed by one row per issue. Rows are sorted by descending severity and then by message. The
 * sheet and column widths come from the base class helpers CreateWorksheetPart and SetColumnWidth.
 * Project, with its ProjectEditorViewModel.ErrorsList, must be set before GenerateReport runs.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;

using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

using CivilDataShortcut;
using System.Windows.Controls;
using Row = DocumentFormat.OpenXml.Spreadsheet.Row;

namespace Bentley.DSProjectEditor.Reports
{
    public class IssuesExcelReport : ExcelReportBase
    {
        #region Public Properties

        public ProjectViewModel Project { get; set; }

        #endregion

        #region Protected methods

        protected override void GenerateReport(SpreadsheetDocument doc)
        {
            SheetData sheetData;
            var worksheetPart = CreateWorksheetPart(doc, Localisation.Issues_Report, out sheetData);

            // The widths for columns 1 to 4 follow the header order: severity, shortcut name,
            // issue text, shortcut type.
            SetColumnWidth(worksheetPart.Worksheet, 1, 10);
            SetColumnWidth(worksheetPart.Worksheet, 2, 40);
            SetColumnWidth(worksheetPart.Worksheet, 3, 70);
            SetColumnWidth(worksheetPart.Worksheet, 4, 20);
            // OpenXml row indexes are 1-based. The header uses row 1, and the post-increment makes
            // the first issue row 2.
            uint n = 1;
            var headerRow = new Row() { RowIndex = n++ };
            sheetData.Append(headerRow);
            foreach (string s in new String[] { 
                Localisation.Severity, 
                Localisation.Data_Shortcut_Name, 
                Localisation.Issue, 
                Localisation.Data_Shortcut_Type })
            {
                // StyleIndex picks a cell format from the workbook stylesheet: 7 for the header
                // cells here and 6 for the body cells below.
                var headerCell = new Cell()
                {
                    DataType = CellValues.String,
                    CellValue = new CellValue(s),
                    StyleIndex = 7
                };
                headerRow.AppendChild(headerCell);
            }

            var dsTypeConv = new DatashortcutTypeToStringConverter();
            var severityConv = new SeverityToStringConverter();

             // For example, two issues with equal severity and the messages "b" and "a" are
             // written as "a" then "b", and both come after any issue of higher severity.
             foreach(var issue in this.Project.ProjectEditorViewModel.ErrorsList.OrderByDescending(e => e.ErrorSeverity).ThenBy(e => e.Message))
            {
                var projectRow = new Row() { RowIndex = n++ };
                sheetData.Append(projectRow);
                projectRow.AppendChild(new Cell()
                {
                    DataType = CellValues.String,
                    CellValue = new CellValue(severityConv.Convert(issue.ErrorSeverity, null, null, null) as string),
                    StyleIndex=6
                });
                // The as cast gives null for issues not tied to a data shortcut. Those rows get
                // empty name and type cells instead of failing.
                var dsViewModel = issue.Object as DatashortcutViewModel;
                projectRow.AppendChild(new Cell()
                {
                    DataType = CellValues.String,
                    CellValue = new CellValue(dsViewModel != null? dsViewModel.Name: ""),
                    StyleIndex = 6
                });
                projectRow.AppendChild(new Cell()
                {
                    DataType = CellValues.String,
                    CellValue = new CellValue(issue.Message),
                    StyleIndex = 6
                });
                projectRow.AppendChild(new Cell()
                {
                    DataType = CellValues.String,
                    CellValue = new CellValue(
                        dsViewModel != null ? dsTypeConv.Convert(dsViewModel.DataShortcut.Type, null, null, null) as string: ""),
                    StyleIndex = 6
                });
            }
        }

        #endregion
    }
}
