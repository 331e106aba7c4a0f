/*
 * Test support that runs a named extension inside the example bundle host and returns the engine
 * whose variables the tests read. The static constructor points Mono's registry at a temporary
 * folder before the first Registry call, and refuses to go on if that folder was not used, so the
 * tests write only to their own keys. SetRegistry, KeepCase and NewFolder set up keys, cased links
 * and folders, and ClearRegistry undoes them between tests. Run builds the application, loads an
 * optional layout, registers the extension and runs the engine.
 */
using System;
using System.IO;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using Microsoft.Win32;
using WixInstallBAHost;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Bentley.ProjectWise.Bundle.Extensions.Tests
{
    /// <summary>Runs one extension in the example host, over a registry of its own (Mono keeps it in MONO_REGISTRY_PATH).</summary>
    static class Bundle
    {
        /// <summary>
        /// A new GUID for each process keeps runs apart; as a field initializer it is set before
        /// the static constructor body runs.
        /// </summary>
        public static readonly string Folder = Path.Combine(Path.GetTempPath(), "bundle-ext-tests-" + Guid.NewGuid().ToString("N"));

        static Bundle()
        {
            Directory.CreateDirectory(Folder);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Folder, "registry"));
            // Creating a key makes Mono write its store; if the folder is still missing
            // afterwards, the variable was not taken.
            Registry.LocalMachine.CreateSubKey("SOFTWARE").Dispose();
            if (!Directory.Exists(Path.Combine(Folder, "registry")))
                throw new InvalidOperationException("The registry is not the tests' own: they would change the machine's.");
        }

        /// <summary>
        /// Holds the paths of the links made by KeepCase, so that ClearRegistry can delete them.
        /// </summary>
        static readonly System.Collections.Generic.List<string> s_links = new System.Collections.Generic.List<string>();

        public static void ClearRegistry()
        {
            foreach (var link in s_links) File.Delete(link);
            s_links.Clear();
            // Passing false means no error is raised when SOFTWARE is already gone.
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE", false);
        }

        public static void SetRegistry(string key, string name, object value)
        {
            using (var subKey = Registry.LocalMachine.CreateSubKey(key))
                subKey.SetValue(name, value);
        }

        /// <summary>
        /// Mono's registry keeps key names in lower case (one folder a key); a link under the name's own case lists the
        /// key as the Windows registry keeps it.
        /// </summary>
        public static void KeepCase(string parentKey, string name)
        {
            // For example, parentKey @"SOFTWARE\X" with name "R1" gives a link at
            // LocalMachine/software/x/R1 that points at the relative name r1.
            var parent = Path.Combine(Folder, "registry", "LocalMachine", parentKey.ToLowerInvariant().Replace('\\', '/'));
            var link = Path.Combine(parent, name);
            // ln -s needs a Unix-like system; the call waits, so the link exists before any run.
            System.Diagnostics.Process.Start("ln", "-s " + name.ToLowerInvariant() + " " + link).WaitForExit();
            s_links.Add(link);
        }

        public static string NewFolder(bool withContent)
        {
            var folder = Path.Combine(Folder, Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            if (withContent) File.WriteAllText(Path.Combine(folder, "file.txt"), "x");
            return folder;
        }

        public static BurnEngine Run(string extension, string layout = null, LaunchAction action = LaunchAction.Install,
            Display display = Display.None, Action<BurnEngine> arrange = null)
        {
            var engine = new BurnEngine();
            // arrange runs on the bare engine, so whatever it seeds is in place before the
            // application is created.
            arrange?.Invoke(engine);
            var application = Program.CreateApplication(engine, action, display);
            if (layout != null)
            {
                // The layout is written to one shared file, which each run overwrites.
                var layoutFile = Path.Combine(Folder, "Layout.xml");
                File.WriteAllText(layoutFile, layout);
                application.LoadLayout(layoutFile);
            }
            // The extension type is looked up by its full name in the extensions assembly that
            // sits next to the test binaries.
            Program.RegisterExtension(application, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Bentley.ProjectWise.Bundle.Extensions.dll"),
                "Bentley.ProjectWise.Bundle.Extensions." + extension);
            Program.Run(engine);
            return engine;
        }

        public static RelatedProduct Related(string id, string productCode, string version, RelatedOperation operation)
        {
            // Version parses the dotted string and throws on a string it cannot parse.
            return new RelatedProduct { Id = id, ProductCode = productCode, Version = new Version(version), Operation = operation };
        }
    }
}
