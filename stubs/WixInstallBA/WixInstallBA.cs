// Stand-in for the maker's WiX Burn bootstrapper application "WixInstallBA" (the bundle's UI host, not served).
// It is created by BootstrapperCore's factory, hands itself to its extensions (IBeBootstrapperApplication.Register)
// and runs one action: detect, plan, apply, quit. Only the members that built code calls.
using System;
using System.IO;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;

[assembly: BootstrapperApplication(typeof(WixInstallBA.WixInstallBA))]

namespace WixInstallBA
{
    /// <summary>An extension of the bootstrapper application: it hooks the engine's events in Register.</summary>
    public interface IBeBootstrapperApplication
    {
        void Register(BootstrapperApplication baApplication);
    }

    public class WixInstallBA : BootstrapperApplication
    {
        static readonly string[] s_sizeSuffixes = { "bytes", "KB", "MB", "GB", "TB" };

        public WixInstallBA()
        {
            SetupModel = new SetupModel(this);
            SetupViewModel = new SetupViewModel();
            SetupView = new SetupView();
        }

        public static SetupModel SetupModel { get; private set; }

        public static SetupViewModel SetupViewModel { get; private set; }

        public static SetupView SetupView { get; private set; }

        /// <summary>True when the bundle runs without its full UI (/quiet, /passive, embedded).</summary>
        public static bool RunningSilent => SetupModel.Command.Display != Display.Full;

        /// <summary>Reads the bundle's layout (properties, UI sequences, feature tree) from its layout file.</summary>
        public void LoadLayout(string path)
        {
            using (var reader = File.OpenText(path))
                SetupModel.LayoutSettings = LayoutSettings.Load(reader);
            SetupViewModel.Build(SetupModel.LayoutSettings.Features);
        }

        /// <summary>Formats a size in bytes with a unit: 1536 gives "1.5 KB".</summary>
        public static string SizeSuffix(long value)
        {
            if (value < 0) return "-" + SizeSuffix(-value);
            int unit = 0;
            decimal size = value;
            while (size >= 1024 && unit < s_sizeSuffixes.Length - 1)
            {
                size /= 1024;
                unit++;
            }
            return string.Format("{0:0.#} {1}", size, s_sizeSuffixes[unit]);
        }

        protected override void Run()
        {
            Engine.Log(LogLevel.Standard, "WixInstallBA: running " + Command.Action);
            Engine.Detect();
            SetupModel.PlannedAction = Command.Action;
            Engine.Plan(SetupModel.PlannedAction);
            Engine.Apply(IntPtr.Zero);
            Engine.Quit(0);
        }
    }
}
