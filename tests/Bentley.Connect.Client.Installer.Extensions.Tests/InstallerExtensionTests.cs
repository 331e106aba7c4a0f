/*
 * Runs the client bundle's installer extension in the example Burn host, over a Mono registry kept
 * in a temporary folder. A shell script serves as the post-install application and writes its
 * arguments to a log, so a test can tell from the log whether it was launched. The tests expect a
 * launch with --first-run after a passive install. They expect none after an uninstall, with a
 * .NET release below 394806, or with NoStartPostInstall=1.
 */
using System;
using System.Diagnostics;
using System.IO;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using Microsoft.Win32;
using WixInstallBAHost;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Bentley.Connect.Client.Installer.Extensions.Tests
{
    /// <summary>The CONNECTION client bundle's extension, run in the example host over a registry of its own.</summary>
    public class InstallerExtensionTests
    {
        static readonly string s_folder = Path.Combine(Path.GetTempPath(), "client-installer-tests-" + Guid.NewGuid().ToString("N"));
        readonly string m_launchLog = Path.Combine(s_folder, "launched.log");
        readonly string m_postInstallApp = Path.Combine(s_folder, "post-install.sh");

        static InstallerExtensionTests()
        {
            Directory.CreateDirectory(s_folder);
            // Redirects Mono's registry into the test folder before any registry use; the folder
            // check then confirms the redirect took effect before any test writes keys.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(s_folder, "registry"));
            Registry.LocalMachine.CreateSubKey("SOFTWARE").Dispose();
            if (!Directory.Exists(Path.Combine(s_folder, "registry")))
                throw new InvalidOperationException("The registry is not the tests' own: they would change the machine's.");
        }

        public InstallerExtensionTests()
        {
            // xUnit creates an instance per test, so each test starts with no SOFTWARE keys, no
            // launch log and a freshly written script.
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE", false);
            File.Delete(m_launchLog);
            File.WriteAllText(m_postInstallApp, "#!/bin/sh\necho \"$@\" > " + m_launchLog + "\n");
            // The script needs execute permission to be launched; WaitForExit makes sure chmod has
            // finished first.
            Process.Start("chmod", "+x " + m_postInstallApp).WaitForExit();
        }

        static void InstallDotNet(int release)
        {
            // Sets the installed .NET release that the extension checks before launching.
            using (var key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full"))
                key.SetValue("Release", release);
        }

        BurnEngine Run(Display display, params string[] variables)
        {
            return Run(LaunchAction.Install, display, variables);
        }

        BurnEngine Run(LaunchAction action, Display display, params string[] variables)
        {
            var engine = new BurnEngine();
            engine.Variables["PostInstallLaunchApplication"] = m_postInstallApp;
            engine.Variables["PostInstallLaunchApplicationArgs"] = "--first-run";
            foreach (var variable in variables)
            {
                var pair = variable.Split('=');
                // Each variable is given as name=value and split at '='.
                engine.Variables[pair[0]] = pair[1];
            }
            var application = Program.CreateApplication(engine, action, display);
            Program.RegisterExtension(application, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Bentley.Connect.Client.Installer.Extensions.dll"),
                "Bentley.Connect.Client.Installer.Extensions.BeDesktopClientInstallerExtension");
            Program.Run(engine);
            return engine;
        }

        [Fact]
        public void AfterTheInstallShutdownLaunchesThePostInstallApplication()
        {
            InstallDotNet(394806);

            var engine = Run(Display.Passive);

            Assert.Equal(((int)Display.Passive).ToString(), engine.Variables["BeBundleUIlevel"]);
            Assert.True(long.Parse(engine.Variables["BeInstallTime"]) > 0);
            Assert.Equal("--first-run", File.ReadAllText(m_launchLog).Trim());
        }

        [Fact]
        public void AfterTheUninstallShutdownThePostInstallApplicationIsNotLaunched()
        {
            InstallDotNet(394806);

            var engine = Run(LaunchAction.Uninstall, Display.Passive);

            Assert.False(File.Exists(m_launchLog));
            Assert.Contains(engine.LogLines, line => line.Contains("This action will be skipped"));
        }

        [Theory]
        [InlineData(394802, new string[0])]               // older than .NET 4.6.2
        [InlineData(394806, new[] { "NoStartPostInstall=1" })]
        public void ThePostInstallApplicationIsNotLaunched(int dotNetRelease, string[] variables)
        {
            InstallDotNet(dotNetRelease);

            var engine = Run(Display.Full, variables);

            Assert.False(File.Exists(m_launchLog));
            // Releases below 394806 log the missing .NET message; the NoStartPostInstall case logs
            // the skip message instead.
            Assert.Contains(engine.LogLines, line => line.Contains(dotNetRelease < 394806 ? ".Net 4.6.2 or later not found" : "Skipping post install launch"));
        }
    }
}
