/*
 * Turns the active Revit schedule view into a styled Excel workbook and publishes it into a
 * project folder. PublishReport checks the project, the folder and the view, then exports the
 * schedule as tab-delimited text into a temporary folder. It reads that text back and overwrites
 * the same file with a one-sheet xlsx built by CreateWorksheetPart, CreateStyles and
 * SetColumnWidth. The style indices chosen in the row loop point into the CellFormats order
 * defined in CreateStyles, so the two must change together. The finished file goes to a
 * ProjectWise, share or local target depending on how the folder is mapped.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using ProjectPlugin.Utils;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation.Editors;
using SolriLia;
using Color = DocumentFormat.OpenXml.Spreadsheet.Color;
namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Command bound to one project folder; the stored folder may be replaced during PublishReport,
    /// so its state persists between runs of the same instance.
    /// </summary>
    public class ReportCmdHandler : ObservableCommand
    {
        /// <summary>
        /// Replaced on each publish by the matching folder from the current project, or by null
        /// when no folder has that Id; once null, CanExecute returns false for this instance.
        /// </summary>
        private ProjectFolder _projectFolder;
        /// <summary>
        /// Next SheetId to hand out; CreateWorksheetPart post-increments it and nothing resets it,
        /// so each workbook this instance builds gets the next number in sequence.
        /// </summary>
        private uint _lastUsedSheetId = 1;

        public ReportCmdHandler(ProjectFolder projectFolder)
        {
            _projectFolder = projectFolder;
        }

        /// <summary>
        /// Abstract virtual method to execute the command handler.
        /// </summary>
        /// <param name="parameter">
        /// The command parameter.
        /// </param>
        public override void Execute(object parameter)
        {
            // All work happens in PublishReport; the parameter is not used.
            PublishReport();
        }

        /// <summary>
        /// Implementation to publish a report
        /// </summary>
        private void PublishReport()
        {
            using (new ScopesLogger())
            {
                SolriLia.ProjectDocument projectDocument = Application.Instance.ProjectDocument;
                // Stops before any folder lookup or export when the project document no longer
                // exists.
                if (!projectDocument.Document.Exists)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectIsDeleted, LocalizedStrings.ReportCmdHandler_Execute_Publish_report, MessageBoxButton.OK, MessageBoxImage.Hand);
                    return;
                }
                // The view model is passed as a lambda, so it is fetched from Application.Instance
                // when the getter runs rather than now.
                var projectFolderUpdated = new ProjectFolderUpdated(projectDocument, _projectFolder)
                {
                    viewModelGetter = () => Application.Instance.ProjectViewModel
                };

                using (projectFolderUpdated)
                {
                    // Looks the folder up again by Id so later steps act on the instance from the
                    // current project rather than on the one captured by the constructor.
                    _projectFolder =
                        projectDocument.Project.GetAllFolders()
                            .FirstOrDefault(f => f.Id == _projectFolder.Id);

                    if (_projectFolder == null)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ReportCmdHandler_Execute_Destination_folder_is_deleted_in_project, LocalizedStrings.ReportCmdHandler_Execute_Publish_report, MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }
                    using (
                        TemporaryFolder temporaryFolder = TemporaryFolder.Create())
                    {
                        // A temporary folder without a path means there is nowhere to write the
                        // export, so the command stops here.
                        if (temporaryFolder.Path == null)
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.Output_folder_does_not_exist, LocalizedStrings.ReportCmdHandler_Execute_Publish_report, MessageBoxButton.OK, MessageBoxImage.Hand);
                            return;
                        }

                        UIDocument uidoc = Application.Instance.UIApp.ActiveUIDocument;

                        // CanExecute already checks for a schedule, but the active view can change
                        // before Execute runs, so the cast is checked again; any non-schedule view
                        // yields null.
                        var view = uidoc.ActiveView as ViewSchedule;
                        if (view == null)
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.ReportCmdHandler_Execute_Invalid_view_is_selected, LocalizedStrings.ReportCmdHandler_Execute_Publish_report, MessageBoxButton.OK, MessageBoxImage.Hand);
                            return;
                        }

                        // track feature usage
                        Application.Instance.TrackFeatureUsage(FeatureTrackingIds.PublishReport, null);

                        // set up output folder and file names

                        string titleWithoutExtension = uidoc.Document.Title.Replace('.', '-');

                        //if current document title ends with rvt, remove it
                        int number = titleWithoutExtension.LastIndexOf("rvt", StringComparison.Ordinal);

                        // A trailing "rvt" is stripped only when it ends the string; "Tower.rvt"
                        // becomes "Tower-rvt" and then "Tower-", so the hyphen from the replaced
                        // dot stays in the name.
                        if (-1 != number && titleWithoutExtension.Length == number + "rvt".Length)
                        {
                            titleWithoutExtension = titleWithoutExtension.Substring(0, number);
                        }

                        // Title and view name are joined with no separator, e.g. "Tower-" and
                        // "Door Schedule" give "Tower-Door Schedule.xlsx".
                        string reportFileName = titleWithoutExtension + view.Name + ".xlsx";
                        string reportFilePath = Path.Combine(temporaryFolder.Path, reportFileName);

                        // The naming rule may return a different path, built from the view's
                        // parameter attributes.
                        reportFilePath = Extenstions.GetFilePathByRule(_projectFolder, reportFilePath,
                            RevitUtils.GetAttributes(view.Parameters, false, true));

                        // The export and every later publish call rebuild the path from the
                        // temporary folder plus this name, so the name must match the path the
                        // naming rule returned.
                        reportFileName = Path.GetFileName(reportFilePath);

                        try
                        {
                            // The export uses a tab as the field delimiter because the read-back
                            // loop splits each line on '\t'.
                            string sTab = "";
                            sTab += "\t";

                            // The export writes plain delimited text under the .xlsx name; that
                            // file is read back and then replaced by the real workbook.
                            view.Export(temporaryFolder.Path, reportFileName, new ViewScheduleExportOptions()
                            {
                                FieldDelimiter = sTab
                            });
                        }
                        catch
                        {
                            // Any exception from the export is caught here and reported with the
                            // same message as a missing output file.
                            Ump.Provider.MsgBox(LocalizedStrings.ReportCmdHandler_Execute_Failed_to_export_schedule, LocalizedStrings.ReportCmdHandler_Execute_Publish_report, MessageBoxButton.OK, MessageBoxImage.Hand);
                            return;
                        }
                        // A successful export call is not taken as proof that the file exists, so
                        // its presence on disk is checked before reading.
                        if (!File.Exists(reportFilePath))
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.ReportCmdHandler_Execute_Failed_to_export_schedule, LocalizedStrings.ReportCmdHandler_Execute_Publish_report, MessageBoxButton.OK, MessageBoxImage.Hand);
                            return;
                        }

                        // One list per text line and one string per tab-separated field; values
                        // still carry their surrounding quotes, which are removed per cell below.
                        List<List<string>> csvData = new List<List<string>>();
                        using (StreamReader file = new StreamReader(reportFilePath))
                        {
                            while (!file.EndOfStream)
                            {
                                string line = file.ReadLine();
                                if (line != null)
                                {
                                    csvData.Add(line.Split('\t').ToList());
                                }
                            }
                        }
                        
                        // write data from CSV to new xlsx                      
                        using (SpreadsheetDocument spreadsheetDocument = SpreadsheetDocument.Create(reportFilePath, SpreadsheetDocumentType.Workbook))
                        {
                            // SpreadsheetDocument.Create replaces the text file read above, which
                            // is why the whole file was loaded into csvData first.
                            WorkbookPart workbookPart = spreadsheetDocument.AddWorkbookPart();
                            spreadsheetDocument.WorkbookPart.Workbook = new Workbook();

                            // The stylesheet must exist before cells are written, since each cell
                            // refers to a CellFormat index from CreateStyles.
                            WorkbookStylesPart workbookStylesPart = workbookPart.AddNewPart<WorkbookStylesPart>();
                            workbookStylesPart.Stylesheet = CreateStyles();
                            workbookStylesPart.Stylesheet.Save();

                            // Create sheet
                            SheetData sheetData;
                            // The worksheet is registered under the view name, sanitised by
                            // ToSheetName.
                            WorksheetPart worksheetPart = CreateWorksheetPart(spreadsheetDocument, view.Name, out sheetData);

                            // Incremented as each Row is created, so inside the cell loop it is
                            // one ahead: rowCounter == 2 means the first row is being written.
                            uint rowCounter = 1;
                            // Becomes true at the first row where every field is exactly "" in
                            // quotes; that row counts as already past the header.
                            bool headerFound = false;
                            
                            // Widest row seen, used to size the columns once all rows are written.
                            int maxColumnCounter = 0;

                            foreach (List<string> rowData in csvData)
                            {

                                Row row = new Row()
                                {
                                    RowIndex = rowCounter++
                                };
                                sheetData.Append(row);
                                // loop through data and output in the appropriate cell
                                if (!headerFound)
                                {
                                    // Checked before the row's cells are written, so the all-empty
                                    // marker row itself already gets the data style 6.
                                    if (rowData.All(v => v == "\"\""))
                                    {
                                        headerFound = true;
                                    }
                                }

                                int columLocalCounter = 0;
                                foreach (string rowDataValue in rowData)
                                {
                                    // Trim removes every leading and trailing double quote, not
                                    // just one pair.
                                    string cellValua = rowDataValue.Trim('"');
                                    CellValues dataType = CellValues.String;
                                    double dObject;
                                    // Parsing uses the current culture and the value is rewritten
                                    // invariantly; under en-US "1,000" parses to 1000 and is
                                    // stored as "1000".
                                    if (Double.TryParse(cellValua, out dObject))
                                    {
                                        dataType = CellValues.Number;
                                        cellValua = dObject.ToString("R", CultureInfo.InvariantCulture);
                                    }
                                    DateTime dt;
                                    if (dataType != CellValues.Number && DateTime.TryParse(cellValua, out dt))
                                    {
                                        dataType = CellValues.String;
                                    }
                                    // Row 1 gets style 1 (bold), rows before the empty marker row
                                    // get style 7 (bold with thin border), and the marker row and
                                    // all later rows get style 6 (thin border).
                                    uint style = 6;
                                    if (rowCounter == 2) style = 1;
                                    else if (!headerFound) style = 7;

                                    row.AppendChild(new Cell
                                    {
                                        DataType = dataType, CellValue = new CellValue(cellValua), StyleIndex = style,
                                    });
                                    columLocalCounter++;
                                }

                                // Rows can differ in field count, so the maximum is kept to give
                                // every used column a width.
                                if (columLocalCounter > maxColumnCounter)
                                {
                                    maxColumnCounter = columLocalCounter;
                                }
                            }
                            
                            //set the same custom width for every used column
                            for (uint index = 1; index <= maxColumnCounter; index++)
                            {
                                // Columns are numbered from 1; with no rows the loop does not run
                                // and no Columns element is added.
                                SetColumnWidth(worksheetPart.Worksheet, index, 20);
                            }

                            // save
                            spreadsheetDocument.WorkbookPart.Workbook.Save();

                        }


                        // Passed by ref to the publish calls, which record the user's choice in
                        // lastFileOperation; that choice is checked before the result.
                        FileOperationDialogParams fileOperationDialogParams = new FileOperationDialogParams(FileOperation.SaveAs, false, true);
                        
                        // ProjectWise-mapped folders publish through PublishFile; the returned
                        // identifier in iMId is not used afterwards.
                        if (_projectFolder.IsPwMapped)
                        {
                            string iMId = null;
                            var resfile = _projectFolder.PublishFile(Path.Combine(temporaryFolder.Path, reportFileName), out iMId, ref fileOperationDialogParams, true, null);
                            // Cancel or Skip ends the command silently, without the failure
                            // message and without setting NeedUpdate.
                            if (fileOperationDialogParams.lastFileOperation == FileOperation.Cancel ||
                                fileOperationDialogParams.lastFileOperation == FileOperation.Skip)
                            {
                                return;
                            }

                            if (string.IsNullOrEmpty(resfile))
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.ReportCmdHandler_Execute_Failed_to_export_schedule, LocalizedStrings.ReportCmdHandler_Execute_Publish_report, MessageBoxButton.OK, MessageBoxImage.Hand);
                                return;
                            }
                        }
                        else
                        {
                            bool res = false;
                            // Share publishing counts as success when a non-null object is
                            // returned, local publishing when a non-empty string is returned.
                            if (_projectFolder.IsProjectShareMapped)
                            {
                                res = _projectFolder.PublishFileToShare(Path.Combine(temporaryFolder.Path, reportFileName), ref fileOperationDialogParams) != null;
                            }
                            else
                            {
                                res = !string.IsNullOrEmpty(
                                    _projectFolder.PublishFileToLocal(Path.Combine(temporaryFolder.Path, reportFileName), ref fileOperationDialogParams));
                            }

                            // As in the ProjectWise branch, a user cancel or skip is checked first
                            // so it is not reported as a failure.
                            if (fileOperationDialogParams.lastFileOperation == FileOperation.Cancel ||
                                fileOperationDialogParams.lastFileOperation == FileOperation.Skip)
                            {
                                return;
                            }

                            if (!res)
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.ReportCmdHandler_Execute_Failed_to_export_schedule, LocalizedStrings.ReportCmdHandler_Execute_Publish_report, MessageBoxButton.OK, MessageBoxImage.Hand);
                                return;
                            }
                        }

                        // Set only after a publish has succeeded; every earlier return leaves it
                        // unset.
                        projectFolderUpdated.NeedUpdate = true;
                    }
                }
            }
        }

        /// <summary>
        /// Abstract inline method to determine whether a command can execute. The command is available
        /// when a project folder is set and the active view is a schedule.
        /// </summary>
        /// <param name="parameter">
        /// The command parameter.
        /// </param>
        /// <returns>
        /// True if command can execute, otherwise false.
        /// </returns>
        public override bool CanExecute(object parameter)
        {
            // Each link of the chain is null-checked before the next is read, and a null
            // _projectFolder left by a deleted folder also disables the command.
            return _projectFolder != null && Application.Instance.UIApp.ActiveUIDocument != null &&
                Application.Instance.UIApp.ActiveUIDocument.ActiveView != null &&
                Application.Instance.UIApp.ActiveUIDocument.ActiveView.ViewType == ViewType.Schedule;
        }

        /// <summary>
        /// Sets custom column width for given column to be wider than default for excel
        /// </summary>
        /// <param name="worksheet">worksheet to work</param>
        /// <param name="index">index of custom column</param>
        /// <param name="dwidth"> custom width</param>
        protected void SetColumnWidth(Worksheet worksheet, uint index, DoubleValue dwidth)
        {
            // Only a Column whose Min and Max both equal index is reused; an entry covering a
            // wider range that includes index is not matched, so a new single-column entry is
            // added.
            Columns columns = worksheet.GetFirstChild<Columns>();
            if (columns != null) //let's try to find the collumn
            {
                var columnsWithIndex = columns.Elements<Column>().Where(r => r.Min == index).Where(r => r.Max == index);
                if (columnsWithIndex.Any())
                {
                    columnsWithIndex.First().Width = dwidth;
                    return;
                }

                //we did't find the column -> need to create one
                var column1 = new Column { Min = index, Max = index, Width = dwidth, CustomWidth = true};
                // Entries are appended in call order; the caller loops upward from 1, so they end
                // up sorted by index.
                columns.Append(column1);
            }
            else //no columns -> you need to create one
            {
                // First call for a worksheet creates the Columns element; later calls find it and
                // take the branch above.
                columns = new Columns();
                var column1 = new Column { Min = index, Max = index, Width = dwidth, CustomWidth = true };
                columns.Append(column1);
                // The worksheets made here have no SheetFormatProperties, so the reference is null
                // and the SDK prepends Columns, keeping it before SheetData as the schema
                // requires.
                worksheet.InsertAfter(columns, worksheet.GetFirstChild<SheetFormatProperties>());
            }
        }

        /// <summary>
        /// Creates the worksheet part, links it into the workbook through a Sheet entry and returns
        /// the SheetData for the caller to fill.
        /// </summary>
        protected WorksheetPart CreateWorksheetPart(SpreadsheetDocument doc, string sheetName, out SheetData sheetData) 
        {
            var worksheetPart = doc.WorkbookPart.AddNewPart<WorksheetPart>();
            sheetData = new SheetData();            
            var worksheet = new Worksheet(sheetData);
            // A new Sheets element is appended on every call, so one call per workbook gives
            // exactly one Sheets element.
            var sheets = doc.WorkbookPart.Workbook.AppendChild(new Sheets());
            // Id is the relationship id linking the Sheet entry to its worksheet part.
            var sheet = new Sheet
            {
                Id = doc.WorkbookPart.GetIdOfPart(worksheetPart),
                SheetId = _lastUsedSheetId++,
                Name = ToSheetName(sheetName)
            };
            sheets.Append(sheet);            

            worksheetPart.Worksheet = worksheet;
            return worksheetPart;
        }

        /// <summary>
        /// Makes a view name usable as an Excel sheet name: "Doors: Level 1/2" becomes "Doors_
        /// Level 1_2".
        /// </summary>
        private static string ToSheetName(string name)
        {
            string result = name ?? string.Empty;
            foreach (char c in new[] { ':', '\\', '/', '?', '*', '[', ']' })
            {
                result = result.Replace(c, '_');
            }
            // Apostrophes are trimmed from both ends, and again from the end after truncation,
            // because a cut can expose a new trailing one.
            result = result.Trim('\'');
            // Names longer than 31 characters are cut to the first 31, matching Excel's sheet name
            // length limit.
            if (result.Length > 31)
            {
                result = result.Substring(0, 31).TrimEnd('\'');
            }
            // A null name, or one made only of apostrophes, falls back to "Sheet1".
            return result.Length == 0 ? "Sheet1" : result;
        }

        /// <summary>
        /// The order of each collection is the index that CellFormat ids and cell StyleIndex values
        /// refer to, so reordering entries changes how existing references render.
        /// </summary>
        protected Stylesheet CreateStyles()
        {
            var stylesheet = new Stylesheet(
                new Fonts(
                   new Font( // 0 default font
                        new FontSize() { Val = 11 },
                        new Color() { Rgb = "000000" },
                        new FontName() { Val = "Calibri" }),
                   new Font( // 1 bold font
                        new Bold(),
                        new FontSize() { Val = 11 },
                        new Color() { Rgb = "000000" },
                        new FontName() { Val = "Calibri" }),
                   new Font( // 2 italic font
                        new Italic(),
                        new FontSize() { Val = 11 },
                        new Color() { Rgb = "000000" },
                        new FontName() { Val = "Calibri" }),
                   new Font( // 3 title font
                        new FontSize() { Val = 16 },
                        new Color() { Rgb = "000000" },
                        new FontName() { Val = "Times New Roman" })
                        ),
                    new Fills(
                        new Fill(new PatternFill() { PatternType = PatternValues.None }), // 0 default fill required by Excel
                        new Fill(new PatternFill() { PatternType = PatternValues.Gray125 }), // 1 default fill required by Excel
                        new Fill(new PatternFill(new ForegroundColor() { Rgb = "FFFFFF00" }) { PatternType = PatternValues.Solid })
                        ),
                    new Borders(
                        new Border( // 0 no border cells
                            new LeftBorder(),
                            new RightBorder(),
                            new TopBorder(),
                            new BottomBorder(),
                            new DiagonalBorder()),
                        new Border( // 1 thin border cells
                            new LeftBorder(new Color() { Auto = true }) { Style = BorderStyleValues.Thin },
                            new RightBorder(new Color() { Auto = true }) { Style = BorderStyleValues.Thin },
                            new TopBorder(new Color() { Auto = true }) { Style = BorderStyleValues.Thin },
                            new BottomBorder(new Color() { Auto = true }) { Style = BorderStyleValues.Thin },
                            new DiagonalBorder()),
                        new Border( // 2 medium border cells
                            new LeftBorder(new Color() { Auto = true }) { Style = BorderStyleValues.Medium },
                            new RightBorder(new Color() { Auto = true }) { Style = BorderStyleValues.Medium },
                            new TopBorder(new Color() { Auto = true }) { Style = BorderStyleValues.Medium },
                            new BottomBorder(new Color() { Auto = true }) { Style = BorderStyleValues.Medium },
                            new DiagonalBorder())
                        ),
                    new CellFormats(
                        new CellFormat { FontId = 0, FillId = 0, BorderId = 0 }, // 0 default
                        new CellFormat { FontId = 1, FillId = 0, BorderId = 0, ApplyFont = true }, // 1 bold
                        new CellFormat { FontId = 2, FillId = 0, BorderId = 0, ApplyFont = true }, // 2 italic
                        new CellFormat { FontId = 3, FillId = 0, BorderId = 0, ApplyFont = true }, // 3 title
                        new CellFormat { FontId = 0, FillId = 2, BorderId = 0, ApplyFill = true }, // 4 yellow fill
                        new CellFormat(new Alignment { Horizontal = HorizontalAlignmentValues.Center, Vertical = VerticalAlignmentValues.Center }) // 5 alignment
                        {
                            FontId = 0,
                            FillId = 0,
                            BorderId = 0,
                            ApplyAlignment = true
                        },
                        new CellFormat { FontId = 0, FillId = 0, BorderId = 1, ApplyBorder = true },// 6 thin border
                        new CellFormat { FontId = 1, FillId = 0, BorderId = 1, ApplyFont = true , ApplyBorder = true }// 7 bold + thin border
                    ));

            // Only CellFormats 1, 6 and 7 are used by PublishReport; the other formats and the
            // yellow fill are defined but not applied by the row loop.
            return stylesheet;
        }
    }
}
