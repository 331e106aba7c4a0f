/*
 * Runs the AddinPatcher_Uninstall entry point by reflection and checks which msiexec command line
 * it started. RunMain climbs up from the test's base directory until it finds a folder holding
 * stubs/msiexec, and puts that folder first on PATH. It then points MSIEXEC_LOG at a fresh temp
 * file and reads back what was logged. PATH is restored even when Main throws, and a null result
 * means no msiexec ran.
 */
using System;
using System.IO;
using System.Reflection;
using Xunit;

namespace AddinPatcher_Uninstall.Tests
{
    public class AddinPatcherRemoverTests
    {
        static string RunMain(params string[] args)
        {
            var dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!Directory.Exists(Path.Combine(dir, "stubs", "msiexec"))) dir = Path.GetDirectoryName(dir);
            // A new GUID-named log file per call means an earlier run's output can never be read
            // as this one's.
            var log = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".log");
            Environment.SetEnvironmentVariable("MSIEXEC_LOG", log);
            var path = Environment.GetEnvironmentVariable("PATH");
            // Prepending the folder makes Main's msiexec resolve there before any system copy
            // further along PATH.
            Environment.SetEnvironmentVariable("PATH", Path.Combine(dir, "stubs", "msiexec") + Path.PathSeparator + path);
            try
            {
                // Main is static and non-public, so it is looked up by name in the
                // AddinPatcher_Uninstall assembly rather than called directly.
                var main = Type.GetType("AddinPatcher_Uninstall.AddinPatcherRemover, AddinPatcher_Uninstall")
                    .GetMethod("Main", BindingFlags.Static | BindingFlags.NonPublic);
                main.Invoke(null, new object[] { args });
            }
            finally { Environment.SetEnvironmentVariable("PATH", path); }
            return File.Exists(log) ? File.ReadAllText(log) : null;
        }

        [Fact]
        public void RemovesTheNamedPackageQuietly()
        {
            // The argument has a double quote inside it. The expected log has the quote removed
            // and the name passed whole after /qn and /x, with each argument followed by a bar and
            // the record ended by a newline.
            Assert.Equal("/qn|/x|My AddinPatcher.msi|\n", RunMain("My Addin\"Patcher.msi"));
        }

        [Fact]
        public void WithoutArgumentStartsNothing()
        {
            // With no argument, Main starts no msiexec, so no log file exists and RunMain gives
            // null.
            Assert.Null(RunMain());
        }
    }
}
