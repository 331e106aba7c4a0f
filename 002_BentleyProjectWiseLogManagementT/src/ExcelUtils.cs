/*
 * Converts a text log into an .xlsx workbook. splitFileToLines reads the log and groups physical
 * lines into entries that each start with a timestamp. LogFileLine breaks each entry into
 * timestamp, severity, thread, logger and message. SaveLogAsXLSXOpenXML copies a template workbook
 * to the target path and writes one row per entry into Sheet1, from row 2 down in columns A to E,
 * styled by severity. Cells are reached through getCell and getRow, which share the static
 * createdRows cache; SaveLogAsXLSXOpenXML resets that cache before writing, so the helpers can
 * only be used after it is set.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;

using System.Globalization;

using Path = System.IO.Path;
using System.Windows;

namespace Bentley.ProjectWise.LogManagementTool
{
    class ExcelUtils
    {
        /// <summary>
        /// Holds one parsed log entry; its properties are set only by the constructor.
        /// </summary>
        public class LogFileLine
        {
            public DateTime Timestamp { get; private set; }
            public MessageSeverity Severity { get; private set; }
            public string Thread { get; private set; }
            public string Logger { get; private set; }
            public string Message { get; private set; }

            public enum MessageSeverity { ERROR, WARN, INFO, DEBUG, FATAL };

            /// <summary>
            /// Expects an entry of the form '&lt;date&gt; &lt;time&gt; &lt;level&gt; &lt;thread&gt;
            /// &lt;logger&gt; - &lt;message&gt;'. Only the first ' - ' separates header from
            /// message, so the message may itself contain ' - '. The header is cut on runs of
            /// spaces; fewer than five header tokens or no separator makes the array indexing
            /// throw.
            /// </summary>
            public LogFileLine(string line)
            {
                string[] buffer = line.Split(new string[] { " - " }, 2, StringSplitOptions.None);

                string[] pretext = buffer[0].Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                // Date and time tokens are rejoined with one space to match the parse format.
                var date = pretext[0] + " " + pretext[1];
                var severity = pretext[2];
                var thread = pretext[3];
                var logger = pretext[4];
                var message = buffer[1];

                DateTime timestamp;
                // If parsing fails, the out value is DateTime.MinValue and that is stored without
                // any error.
                DateTime.TryParseExact(date, "yyyy-MM-dd HH:mm:ss,FFF", new CultureInfo("en-US"), DateTimeStyles.None, out timestamp);
                Timestamp = timestamp;
                Severity = getSeverityFromString(severity);
                Thread = thread;
                Logger = logger;
                Message = message;
            }

            /// <summary>
            /// Matching is exact and case-sensitive; any other token, such as 'warn' or 'TRACE',
            /// yields ERROR.
            /// </summary>
            public MessageSeverity getSeverityFromString(string input)
            {
                switch (input)
                {
                    case "WARN": { return MessageSeverity.WARN; }
                    case "DEBUG": { return MessageSeverity.DEBUG; }
                    case "FATAL": { return MessageSeverity.FATAL; }
                    case "INFO": { return MessageSeverity.INFO; }
                    case "ERROR": { return MessageSeverity.ERROR; }
                    default: { return MessageSeverity.ERROR; } // This code should never happen.
                }
            }
        }

        /// <summary>
        /// Row cache keyed by row index, filled by getRow and replaced with an empty dictionary at
        /// the start of each export.
        /// </summary>
        private static Dictionary<uint, Row> createdRows;

        /// <summary>
        /// A missing log or template throws before the target is touched; otherwise any existing
        /// file at XLSXPath is deleted, replaced with a copy of the template, and filled.
        /// </summary>
        public static void SaveLogAsXLSXOpenXML(string originalFileName, string XLSXPath)
        {
            // --------- Template: HOW TO BUILD A WORKBOOK Starter (Open XML SDK 2.5 for Office)
            // Source: https://code.msdn.microsoft.com/How-to-build-a-workbook-0f35a61d
            /* ALTERED
             * --- Combined all methods from the original solution into one file (this one)
             * --- Removed sections that were irrelevant for our purposes
             */
            string templateFilePath = File.Exists(@"..\..\template_light.xlsx") ? @"..\..\template_light.xlsx" : "template_light.xlsx";
            
            /* Validation of existing input params */
            if (!File.Exists(originalFileName))
            {
                throw new FileNotFoundException(
                    "The log file " + originalFileName + " was not found.");
            }
            if (!File.Exists(templateFilePath))
            {
                throw new FileNotFoundException(
                    "The template file was not found.");
            }

            /* Checking if destination file already exists */
            if (File.Exists(XLSXPath))
            {
                File.Delete(XLSXPath);
            }
            // The copy may carry the template's read-only attribute, so that attribute is cleared
            // before the workbook is opened for writing.
            File.Copy(templateFilePath, XLSXPath);
            FileInfo info = new FileInfo(XLSXPath);
            info.IsReadOnly = false;


            // The whole log is parsed before the workbook is opened, so a malformed entry throws
            // before any row is written.
            List<LogFileLine> logFileLines = splitFileToLines(originalFileName);
            using (SpreadsheetDocument document = SpreadsheetDocument.Open(XLSXPath, true))
            {
                // First throws if the template has no sheet named Sheet1.
                string relId = document.WorkbookPart.Workbook.GetFirstChild<Sheets>().Elements<Sheet>().First(s => s.Name.Value.Equals("Sheet1")).Id.Value;
                WorksheetPart worksheetPart = (WorksheetPart)document.WorkbookPart.GetPartById(relId);

                // Ensures the workbook has a shared string part, adding an empty one if the
                // template has none.
                if (!document.WorkbookPart.GetPartsOfType<SharedStringTablePart>().Any())
                {
                    document.WorkbookPart.AddNewPart<SharedStringTablePart>();
                }


                // Maps each severity to a StyleIndex into the template's cell formats; every enum
                // member has an entry, so the lookup below cannot miss.
                Dictionary<LogFileLine.MessageSeverity, UInt32Value> selectedColor = new Dictionary<LogFileLine.MessageSeverity, UInt32Value>()
                {
                    { LogFileLine.MessageSeverity.INFO, 3 },
                    { LogFileLine.MessageSeverity.DEBUG, 4 },
                    { LogFileLine.MessageSeverity.WARN, 5 },
                    { LogFileLine.MessageSeverity.FATAL, 6 },
                    { LogFileLine.MessageSeverity.ERROR, 7 },
                };

                createdRows = new Dictionary<uint, Row>();

                // Row 1 is left as the template has it; entries go in file order from row 2, so
                // the third entry lands in row 4.
                UInt32Value rowIndex = 2;
                foreach (var logFileLine in logFileLines)
                {
                    Cell refCell = getCell(worksheetPart.Worksheet, "A", rowIndex);
                    // FFF omits trailing zeros of the fraction, so a stamp ending in 00,500 is
                    // written ending in 00,5.
                    refCell.CellValue = new CellValue(logFileLine.Timestamp.ToString("yyyy-MM-dd HH:mm:ss,FFF"));
                    refCell.DataType = new EnumValue<CellValues>(CellValues.String);

                    refCell = getCell(worksheetPart.Worksheet, "B", rowIndex);
                    refCell.CellValue = new CellValue(logFileLine.Severity.ToString());
                    refCell.DataType = new EnumValue<CellValues>(CellValues.String);

                    refCell = getCell(worksheetPart.Worksheet, "C", rowIndex);
                    refCell.CellValue = new CellValue(logFileLine.Thread);
                    refCell.DataType = new EnumValue<CellValues>(CellValues.String);

                    refCell = getCell(worksheetPart.Worksheet, "D", rowIndex);
                    refCell.CellValue = new CellValue(logFileLine.Logger);
                    refCell.DataType = new EnumValue<CellValues>(CellValues.String);

                    refCell = getCell(worksheetPart.Worksheet, "E", rowIndex);
                    refCell.CellValue = new CellValue(logFileLine.Message);
                    refCell.DataType = new EnumValue<CellValues>(CellValues.String);

                    // A second pass over columns A to E, walked by character code, applies the
                    // severity style; getCell finds the cells just created.
                    for (int columnCnt = (int)'A'; columnCnt <= (int)'E'; columnCnt++)
                    {
                        refCell = getCell(worksheetPart.Worksheet, ((char)columnCnt).ToString(), rowIndex);
                        refCell.StyleIndex = (UInt32Value)selectedColor[logFileLine.Severity];
                    }

                    // The worksheet is saved after every row, not once at the end.
                    worksheetPart.Worksheet.Save();
                    rowIndex++;
                }
            }
        }

        /// <summary>
        /// Returns the cell for the given column and row, matching the reference case-insensitively
        /// and appending a new cell at the end of the row when none matches. Because new cells go
        /// last, columns must be requested left to right to keep them in column order.
        /// </summary>
        private static Cell getCell(Worksheet worksheet, string columnName, uint rowIndex)
        {
            var row = getRow(worksheet, rowIndex);

            if (row == null)
                return null;

            var cell = row.Elements<Cell>().Where(c =>
                string.Compare
                   (c.CellReference.Value, columnName +
                       rowIndex, true) == 0).FirstOrDefault();

            if (cell == null)
            {
                cell = new Cell();
                cell.CellReference = columnName + rowIndex;
                row.Append(cell);
            }

            return cell;
        }
        /// <summary>
        /// Prefers the cache, then an existing row in SheetData, and otherwise inserts and saves a
        /// new row; whichever row it gets is cached and returned.
        /// </summary>
        private static Row getRow(Worksheet worksheet, uint rowIndex)
        {
            if (createdRows.ContainsKey(rowIndex))
            {
                return createdRows[rowIndex];
            }

            var row = worksheet.GetFirstChild<SheetData>().Elements<Row>().Where(r => r.RowIndex.Value.Equals(rowIndex)).FirstOrDefault();

            if (row == null)
            {
                row = new Row();
                row.RowIndex = rowIndex;
                // Child position rowIndex - 1 lines up with the index only if every lower row
                // exists as a child; for example, row 2 goes in at position 1.
                worksheet.GetFirstChild<SheetData>().InsertAt(row, (int)rowIndex - 1);
                worksheet.Save();
            }

            // Re-reads SheetData to confirm the row is present; if it is not, a message box is
            // shown and the row is still cached and returned.
            if (worksheet.GetFirstChild<SheetData>().Elements<Row>().Where(r => r.RowIndex.Value.Equals(rowIndex)).FirstOrDefault() == null)
            {
                System.Windows.MessageBox.Show(string.Format("Creating row: {0} unsuccessful", rowIndex));
            }

            createdRows[rowIndex] = row;
            return row;
        }

        // Given text and a SharedStringTablePart, creates a SharedStringItem with the specified text 
        // and inserts it into the SharedStringTablePart. If the item already exists, returns its index.
        private static int insertSharedStringItem(string text, SharedStringTablePart shareStringPart)
        {
            // If the part does not contain a SharedStringTable, create one.
            if (shareStringPart.SharedStringTable == null)
            {
                shareStringPart.SharedStringTable = new SharedStringTable();
            }

            // i counts the items passed, so with no match it equals the item count, which is the
            // index the appended item gets; with 3 existing items, new text returns 3.
            int i = 0;

            // Iterate through all the items in the SharedStringTable. If the text already exists, return its index.
            foreach (SharedStringItem item in shareStringPart.SharedStringTable.Elements<SharedStringItem>())
            {
                if (item.InnerText == text)
                {
                    return i;
                }
                i++;
            }

            // The text does not exist in the part. Create the SharedStringItem and return its index.
            shareStringPart.SharedStringTable.AppendChild(new SharedStringItem(new Text(text)));
            shareStringPart.SharedStringTable.Save();

            return i;
        }

        /// <summary>
        /// Splits the log file into separate lines and sorts them into a LogFileLine object.
        /// There might be multiple lines of text in a single LogFileLines object.
        /// </summary>
        /// <param name="fileName">A full path to the log file to be processed.</param>
        private static List<LogFileLine> splitFileToLines(string fileName)
        {
            // FileShare.ReadWrite lets a log still held open for writing by another process be
            // read.
            FileStream contentStream = File.Open(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            List<LogFileLine> lines = new List<LogFileLine>();
            string buffer;
            // Accumulates the current entry across physical lines.
            string output = "";
            using (StreamReader reader = new StreamReader(contentStream))
            {
                while (!reader.EndOfStream)
                {
                    buffer = reader.ReadLine();

                    // If a line is too short (< 23 chars) it doesn't have a timestamp
                    // Therefore, it is automatically contatenated
                    if (buffer.Length < 23)
                    {
                        // Lines under 23 characters, the length of a 'yyyy-MM-dd HH:mm:ss,fff'
                        // stamp, cannot start an entry and are joined to the current one after a
                        // space.
                        output += " " + buffer;
                        continue;
                    }

                    DateTime timestamp;
                    // A line whose first 23 characters parse as a timestamp starts a new entry.
                    if (DateTime.TryParseExact(buffer.Substring(0, 23), "yyyy-MM-dd HH:mm:ss,FFF", new CultureInfo("en-US"), DateTimeStyles.None, out timestamp))
                    {
                        DateTime previousTimestamp;
                        // The previous buffer is emitted only if it also starts with a timestamp,
                        // so text before the first stamped line is dropped.
                        if (output.Length >= 23 && DateTime.TryParseExact(output.Substring(0, 23), "yyyy-MM-dd HH:mm:ss,FFF", new CultureInfo("en-US"), DateTimeStyles.None, out previousTimestamp))
                        {
                            lines.Add(new LogFileLine(output));
                        }
                        output = buffer;
                    }
                    else
                    {
                        // Other lines are joined with a single space, so the whole entry becomes
                        // one line.
                        output += " " + buffer;
                    }
                }
            }

            DateTime lastTimestamp;
            // Flushes the last entry, which the loop never emits because no later stamped line
            // follows it.
            if (output.Length >= 23 && DateTime.TryParseExact(output.Substring(0, 23), "yyyy-MM-dd HH:mm:ss,FFF", new CultureInfo("en-US"), DateTimeStyles.None, out lastTimestamp))
            {
                lines.Add(new LogFileLine(output));
            }
            return lines;
        }
    }
}
