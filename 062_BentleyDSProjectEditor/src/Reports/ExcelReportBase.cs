/*
 * Builds a spreadsheet workbook file at a given path. Generate creates the package with an empty
 * sheet list and a fixed stylesheet, then hands the document to the subclass's GenerateReport.
 * GenerateReport adds sheets through CreateWorksheetPart and may set column widths with
 * SetColumnWidth. All sheets must be added inside that call, because the workbook is saved and the
 * package closed as soon as it returns. Cell formats are addressed by position, so the stylesheet
 * pads six default formats to put the two bordered formats at indices 6 and 7.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using System.Linq;

namespace Bentley.DSProjectEditor.Reports
{
    /// <summary>
    /// An Excel report: a workbook with the report's sheets. Cell style 6 is a bordered text cell, 7 a bordered bold
    /// header cell.
    /// </summary>
    public abstract class ExcelReportBase
    {
        public void Generate(string path)
        {
            // Create overwrites any file already at path, and the using block closes the package
            // even if GenerateReport throws.
            using (SpreadsheetDocument doc = SpreadsheetDocument.Create(path, SpreadsheetDocumentType.Workbook))
            {
                WorkbookPart workbookPart = doc.AddWorkbookPart();
                workbookPart.Workbook = new Workbook(new Sheets());
                // The styles part is attached before GenerateReport runs, so every cell the
                // subclass writes can refer to the style indices defined here.
                WorkbookStylesPart stylesPart = workbookPart.AddNewPart<WorkbookStylesPart>();
                stylesPart.Stylesheet = CreateStylesheet();
                GenerateReport(doc);
                workbookPart.Workbook.Save();
            }
        }

        protected abstract void GenerateReport(SpreadsheetDocument doc);

        protected WorksheetPart CreateWorksheetPart(SpreadsheetDocument doc, string sheetName, out SheetData sheetData)
        {
            WorkbookPart workbookPart = doc.WorkbookPart;
            WorksheetPart worksheetPart = workbookPart.AddNewPart<WorksheetPart>();
            sheetData = new SheetData();
            worksheetPart.Worksheet = new Worksheet(sheetData);
            Sheets sheets = workbookPart.Workbook.Sheets;
            // Sheet ids count up from 1 in the order sheets are added: with two sheets already
            // listed, the new one gets id 3.
            uint sheetId = (uint)sheets.Elements<Sheet>().Count() + 1;
            // GetIdOfPart gives the relationship id that links this sheet entry to its worksheet
            // part.
            sheets.Append(new Sheet { Id = workbookPart.GetIdOfPart(worksheetPart), SheetId = sheetId, Name = sheetName });
            return worksheetPart;
        }

        protected void SetColumnWidth(Worksheet worksheet, uint index, double width)
        {
            Columns columns = worksheet.GetFirstChild<Columns>();
            // The spreadsheet schema requires Columns to come before SheetData inside a Worksheet,
            // so a missing Columns element is inserted ahead of SheetData rather than appended.
            if (columns == null)
                columns = worksheet.InsertBefore(new Columns(), worksheet.GetFirstChild<SheetData>());
            // Each call appends a range covering only this one column index, and CustomWidth makes
            // the width apply.
            columns.Append(new Column { Min = index, Max = index, Width = width, CustomWidth = true });
        }

        private static Stylesheet CreateStylesheet()
        {
            // Font 0 is the default and font 1 is bold; the two fills are the None and Gray125
            // patterns that the spreadsheet format reserves at indices 0 and 1.
            var fonts = new Fonts(new Font(), new Font(new Bold()));
            var fills = new Fills(new Fill(new PatternFill { PatternType = PatternValues.None }),
                                  new Fill(new PatternFill { PatternType = PatternValues.Gray125 }));
            var thin = new Border(new LeftBorder { Style = BorderStyleValues.Thin }, new RightBorder { Style = BorderStyleValues.Thin },
                                  new TopBorder { Style = BorderStyleValues.Thin }, new BottomBorder { Style = BorderStyleValues.Thin },
                                  new DiagonalBorder());
            // Border 0 draws nothing, and border 1 draws thin lines on all four sides.
            var borders = new Borders(new Border(), thin);
            var formats = new CellFormats();
            // Six plain formats fill indices 0 to 5, so the next two land at 6 (wrapped,
            // top-aligned, bordered text) and 7 (bold, bordered header).
            for (int i = 0; i < 6; i++) formats.Append(new CellFormat());
            formats.Append(new CellFormat(new Alignment { WrapText = true, Vertical = VerticalAlignmentValues.Top })
                { BorderId = 1, ApplyBorder = true, ApplyAlignment = true });
            formats.Append(new CellFormat { FontId = 1, BorderId = 1, ApplyFont = true, ApplyBorder = true });
            return new Stylesheet(fonts, fills, borders, formats);
        }
    }
}
