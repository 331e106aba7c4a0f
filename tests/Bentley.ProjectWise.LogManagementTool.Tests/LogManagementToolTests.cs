/*
 * Drives the log management tool's helpers against files in a fresh temporary folder per test. The
 * helpers zip logs, turn a log into a spreadsheet, find and apply presets, locate log files
 * through their logging configuration, and rewrite the logging level. Several helpers read
 * process-wide state: the current directory, the LogConfigFolder setting and PresetUtils.presets.
 * For that reason the assembly runs its tests one at a time, and Dispose restores the starting
 * directory before deleting the folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Bentley.ProjectWise.LogManagementTool;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Bentley.ProjectWise.LogManagementTool.Tests
{
    public class LogManagementToolTests : IDisposable
    {
        /// <summary>
        /// Unique for each test, since xUnit makes a new instance for every test.
        /// </summary>
        private readonly string dir = Path.Combine(Path.GetTempPath(), "lmt-" + Guid.NewGuid().ToString("N"));
        private readonly string startDir = Environment.CurrentDirectory;

        public LogManagementToolTests()
        {
            Directory.CreateDirectory(dir);
        }

        public void Dispose()
        {
            // The directory is restored first because on Windows a folder that is the current
            // directory cannot be deleted.
            Environment.CurrentDirectory = startDir;
            Directory.Delete(dir, true);
        }

        /// <summary>
        /// Parent folders are created, so name may include a subfolder such as config.
        /// </summary>
        private string write(string name, string text)
        {
            string path = Path.Combine(dir, name);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
            return path;
        }

        /// <summary>
        /// A minimal log4net file whose one file appender writes client.log. Tests vary only the
        /// root priority value, and the exact text is compared after a preset is applied.
        /// </summary>
        private static string loggingXml(string priority) =>
            "<?xml version=\"1.0\"?>\n<log4net>\n  <appender name=\"F\" type=\"log4net.Appender.FileAppender\">\n" +
            "    <param name=\"File\" value=\"client.log\" />\n  </appender>\n  <root>\n    <priority value=\"" + priority + "\"/>\n  </root>\n</log4net>\n";

        [Fact]
        public void Zip_KeepsTimeStamps_AndBacksUpOrReplacesAnExistingZip()
        {
            var logs = new List<string>();
            // Each log gets a last-write time one day after the previous one, so the checks show
            // that every entry keeps its own file's time rather than a shared one.
            for (int i = 0; i < 3; i++)
            {
                string log = write("log" + i + ".log", "line " + i);
                File.SetLastWriteTime(log, new DateTime(2020, 1, 2 + i, 3, 4, 6));
                logs.Add(log);
            }
            string zip = Path.Combine(dir, "logs.zip");

            ZipUtils.CompressLogsIntoZip(logs, zip);
            using (ZipArchive archive = ZipFile.OpenRead(zip))
            {
                // Entries are named by file name only, without folders, in the order the paths
                // were given.
                Assert.Equal(new[] { "log0.log", "log1.log", "log2.log" }, archive.Entries.Select(e => e.FullName).ToArray());
                for (int i = 0; i < 3; i++)
                    Assert.Equal(new DateTime(2020, 1, 2 + i, 3, 4, 6), archive.Entries[i].LastWriteTime.DateTime);
            }

            // Zipping over an existing zip with shouldBackup keeps the old three-entry contents in
            // a file matching logs_BACKUP_*.zip, and the new zip holds only the one log given.
            ZipUtils.CompressLogsIntoZip(logs.Take(1).ToList(), zip, shouldBackup: true);
            string backup = Assert.Single(Directory.GetFiles(dir, "logs_BACKUP_*.zip"));
            using (ZipArchive archive = ZipFile.OpenRead(backup))
                Assert.Equal(3, archive.Entries.Count);
            using (ZipArchive archive = ZipFile.OpenRead(zip))
                Assert.Single(archive.Entries);

            // Without shouldBackup the existing zip is replaced and no second backup appears.
            ZipUtils.CompressLogsIntoZip(logs.Skip(1).ToList(), zip, shouldBackup: false);
            Assert.Single(Directory.GetFiles(dir, "logs_BACKUP_*.zip"));
            using (ZipArchive archive = ZipFile.OpenRead(zip))
                Assert.Equal(new[] { "log1.log", "log2.log" }, archive.Entries.Select(e => e.FullName).ToArray());
        }

        [Fact]
        public void Excel_RowsCarryTheLevelOfEachLogLine()
        {
            // Lines in log4net layout: timestamp with milliseconds, level, thread, logger, then "
            // - " and the message. The ERROR entry continues on an indented second line.
            string log = write("client.log",
                "2021-05-06 07:08:09,123 INFO 12 Client.Main - started\n" +
                "2021-05-06 07:08:10,001 WARN 12 Client.Net - slow answer\n" +
                "2021-05-06 07:08:11,500 ERROR 7 Client.Net - failed\n   at Client.Net.Send()\n");
            string xlsx = Path.Combine(dir, "client.xlsx");
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory; // where the program finds its template

            ExcelUtils.SaveLogAsXLSXOpenXML(log, xlsx);

            using (SpreadsheetDocument document = SpreadsheetDocument.Open(xlsx, false))
            {
                // Row 1 is the header, so only rows after it are log entries, sorted by RowIndex
                // rather than element order.
                var rows = document.WorkbookPart.WorksheetParts.First().Worksheet.GetFirstChild<SheetData>().Elements<Row>()
                    .Where(r => r.RowIndex.Value > 1).OrderBy(r => r.RowIndex.Value).ToList();
                Assert.Equal(3, rows.Count);
                Assert.Equal(new[] { "INFO", "WARN", "ERROR" }, rows.Select(r => r.Elements<Cell>().ElementAt(1).CellValue.Text).ToArray());
                // Each level maps to its own style index from the template: INFO 3, WARN 5, ERROR
                // 7.
                Assert.Equal(new uint[] { 3, 5, 7 }, rows.Select(r => r.Elements<Cell>().ElementAt(1).StyleIndex.Value).ToArray());
                Assert.Equal("2021-05-06 07:08:10,001", rows[1].Elements<Cell>().First().CellValue.Text);
                // The continuation line joins its entry's message instead of becoming a row.
                // "failed", then the line break as one space, plus the indent's three spaces,
                // gives four spaces before "at".
                Assert.Equal("failed    at Client.Net.Send()", rows[2].Elements<Cell>().ElementAt(4).CellValue.Text);
            }
        }

        [Fact]
        public void Excel_SkipsALeadingBlankLine_AndKeepsAMessageThatHoldsASpacedDash()
        {
            // The file starts with an empty line, and the message itself holds " - ", the
            // separator that follows the logger name; the message cell must still keep the whole
            // text after the first separator.
            string log = write("client.log", "\n2021-05-06 07:08:09,123 INFO 12 Client.Main - copied a.dgn - b.dgn\n");
            string xlsx = Path.Combine(dir, "client.xlsx");
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory;

            ExcelUtils.SaveLogAsXLSXOpenXML(log, xlsx);

            using (SpreadsheetDocument document = SpreadsheetDocument.Open(xlsx, false))
            {
                // Exactly one data row, so the blank line produced none.
                Row row = Assert.Single(document.WorkbookPart.WorksheetParts.First().Worksheet.GetFirstChild<SheetData>().Elements<Row>(), r => r.RowIndex.Value > 1);
                Assert.Equal("copied a.dgn - b.dgn", row.Elements<Cell>().ElementAt(4).CellValue.Text);
            }
        }

        [Fact]
        public void Presets_AreFound_AndApplyingOneSwapsTheLoggingFilesItHolds()
        {
            // The preset files copied beside the test assembly are copied again under the
            // temporary folder, which becomes the current directory, so a relative presets folder
            // resolves to this copy.
            string presets = Path.Combine(dir, "presets", "Debug");
            Directory.CreateDirectory(presets);
            foreach (string file in Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "presets", "Debug")))
                File.Copy(file, Path.Combine(presets, Path.GetFileName(file)));
            string logging = write(Path.Combine("config", "logging.xml"), loggingXml("error"));
            string other = write(Path.Combine("config", "other.xml"), loggingXml("warn"));
            // LogConfigFolder is a settings value shared by the whole process; it points the
            // helpers at this test's config folder.
            Properties.Settings.Default.LogConfigFolder = Path.Combine(dir, "config");
            Environment.CurrentDirectory = dir;

            PresetUtils.FindExistingPresets();
            // The Debug folder yields one preset, whose display name and affected file list come
            // from its files; only logging.xml is listed.
            Preset preset = Assert.Single(PresetUtils.presets);
            Assert.Equal("Debug logging", preset.DecoratedName);
            Assert.Equal(new[] { "logging.xml" }, preset.AffectedFilesList.ToArray());

            // ApplyPreset returns 1 here with one file changed: logging.xml gets the debug
            // priority, while other.xml, not named by the preset, keeps its exact text.
            Assert.Equal(1, PresetUtils.ApplyPreset(preset));
            Assert.Contains("<priority value=\"debug\"/>", File.ReadAllText(logging));
            Assert.Equal(loggingXml("warn"), File.ReadAllText(other));
        }

        [Fact]
        public void LogFiles_AreFoundThroughTheAppendersOfTheLoggingFiles()
        {
            string logging = write(Path.Combine("config", "logging.xml"), loggingXml("error"));
            // notlogging.xml names other.log in an appender but is not a log4net file, so neither
            // it nor other.log is reported.
            write(Path.Combine("config", "notlogging.xml"), "<settings><appender><file value=\"other.log\"/></appender></settings>");
            write(Path.Combine("config", "other.log"), "");
            string log = write(Path.Combine("config", "client.log"), "");
            Properties.Settings.Default.LogConfigFolder = Path.Combine(dir, "config");

            Assert.Equal(new[] { logging }, LogFindingUtils.getLogXMLFilePaths().ToArray());
            // client.log is found through the File param of logging.xml's appender, resolved in
            // the config folder, and the result records which configuration named it.
            LogFile logFile = Assert.Single(LogFindingUtils.getLogFiles());
            Assert.Equal(log, logFile.FullPath);
            Assert.Equal(logging, logFile.ConfigFilePath);
        }

        [Fact]
        public void SetLogPriority_RewritesKnownLevels_AndLeavesAnUnknownOneAlone()
        {
            // The file holds a known level, warn, and an unknown one, verbose, in separate
            // priority elements.
            string original = write("logging.xml", loggingXml("warn") + "<priority value=\"verbose\"/>\n");
            string rewritten = Path.Combine(dir, "logging.new.xml");

            // The result goes to rewritten: warn becomes debug and is gone, while the unknown
            // verbose is copied unchanged.
            PresetUtils.SetLogPriority(original, rewritten, PresetUtils.LoggerPriority.debug);

            string text = File.ReadAllText(rewritten);
            Assert.Contains("<priority value=\"debug\"/>", text);
            Assert.DoesNotContain("<priority value=\"warn\"/>", text);
            Assert.Contains("<priority value=\"verbose\"/>", text);
        }
    }
}
