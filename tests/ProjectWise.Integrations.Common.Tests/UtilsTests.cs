/*
 * Exercises small shared helpers: view-model change notification, reading the BasicFileInfo stream
 * of a Revit file, a temporary folder that deletes itself, the numeric filter of the attach
 * window, and the byte-size formatter. The Revit test writes compound files with OpenMcdf, with or
 * without a BasicFileInfo stream, and deletes every file it made in a finally block, whether the
 * asserts pass or fail.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Text;
using OpenMcdf;
using ProjectWise.Integrations.Common.UI;
using ProjectWise.Integrations.Common.Utils;
using ProjectWise.Integrations.Common.Utils.Revit;
using Xunit;

namespace ProjectWise.Integrations.Common.Tests
{
    public class UtilsTests
    {
        [Fact]
        public void ViewModelRaisesPropertyChangedWithTheExtractedNameOnlyOnChanges()
        {
            var vm = new AttachReferenceVm();
            var raised = new List<string>();
            vm.PropertyChanged += (s, e) => raised.Add(e.PropertyName);
            vm.Colors = new Dictionary<int, string> { { 0, "Preserve" }, { 1, "Black and white" } };
            // The second assignment of the same value raises nothing. Setting SpecifyWorkset to
            // false raises nothing either, since the list ends with only Colors and Color.
            vm.Color = 1;
            vm.Color = 1;
            vm.SpecifyWorkset = false;
            // The names taken from the lambdas match the names the events carried.
            Assert.Equal(new[] { PropertySupport.ExtractPropertyName(() => vm.Colors), PropertySupport.ExtractPropertyName(() => vm.Color) }, raised);
            Assert.Equal(new[] { "Colors", "Color" }, raised);
            // A lambda whose body is not a property access is rejected with ArgumentException.
            Assert.Throws<ArgumentException>(() => PropertySupport.ExtractPropertyName(() => 42));
        }

        /// <summary>
        /// Writes a compound-file .rvt in the temp folder. When text is given, the file holds a
        /// BasicFileInfo stream of that text in UTF-16; when it is null, the file has no streams.
        /// </summary>
        static string WriteRevitFile(string basicFileInfo)
        {
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".rvt");
            using (RootStorage root = RootStorage.Create(path))
            {
                if (basicFileInfo != null)
                {
                    using (CfbStream stream = root.CreateStream("BasicFileInfo"))
                    {
                        byte[] bytes = Encoding.Unicode.GetBytes(basicFileInfo);
                        stream.Write(bytes, 0, bytes.Length);
                    }
                }
            }
            return path;
        }

        [Fact]
        public void RevitBasicFileInfoTellsWorksharedFiles()
        {
            // The leading NULs and the following line show that the reader finds the Worksharing
            // line inside surrounding content.
            string shared = WriteRevitFile("\0\0Worksharing: Central\r\nUsername: alice\r\n");
            string single = WriteRevitFile("Worksharing: Not enabled\r\n");
            string noStream = WriteRevitFile(null);
            // An empty plain file, not a compound file, which must read as neither valid nor
            // workshared.
            string text = Path.GetTempFileName();
            try
            {
                Assert.True(new RevitBasicFileInfo(shared).Valid);
                Assert.True(new RevitBasicFileInfo(shared).WorkShared);
                Assert.True(new RevitBasicFileInfo(single).Valid);
                Assert.False(new RevitBasicFileInfo(single).WorkShared);
                Assert.False(new RevitBasicFileInfo(noStream).Valid);
                Assert.False(new RevitBasicFileInfo(text).Valid);
                Assert.False(new RevitBasicFileInfo(text).WorkShared);
            }
            finally
            {
                foreach (string f in new[] { shared, single, noStream, text }) File.Delete(f);
            }
        }

        [Fact]
        public void TemporaryFolderIsRemovedWithItsContent()
        {
            string path;
            using (TemporaryFolder folder = TemporaryFolder.Create())
            {
                path = folder.Path;
                Directory.CreateDirectory(Path.Combine(path, "sub"));
                File.WriteAllText(Path.Combine(path, "sub", "a.txt"), "a");
                // A read-only file inside a subfolder: disposing the folder still removes the
                // whole tree.
                File.SetAttributes(Path.Combine(path, "sub", "a.txt"), FileAttributes.ReadOnly);
            }
            Assert.False(Directory.Exists(path));
        }

        [Fact]
        public void CustomRatioBoxTakesTheDecimalPointTypedAlone()
        {
            // A lone "." passes, so a number can be typed starting from its decimal point.
            Assert.True(AttachReferenceWindow.OnlyNumeric("."));
            Assert.True(AttachReferenceWindow.OnlyNumeric("5"));
            Assert.False(AttachReferenceWindow.OnlyNumeric("x"));
        }

        [Fact]
        public void SizesReadAsTheUserReadsThem()
        {
            Assert.Equal("512 B", Win32.BytesToUIString(512));
            // The replace makes the check independent of the culture's decimal separator. 1536
            // bytes is 1536 / 1024 = 1.5 KB.
            Assert.Equal("1.5 KB", Win32.BytesToUIString(1536).Replace(',', '.'));
            // 3 * 1024 * 1024 bytes is exactly 3 MB, which is shown with no decimals.
            Assert.Equal("3 MB", Win32.BytesToUIString(3L * 1024 * 1024));
        }
    }
}
