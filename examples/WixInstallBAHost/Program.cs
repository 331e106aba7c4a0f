// Example host of the bundle extensions of the bootstrapper application WixInstallBA. It does what Burn and its
// managed host do: it creates the bootstrapper application through BootstrapperCore's factory (App.config names
// WixInstallBA), hands it the bundle's layout, loads one extension and registers it, then runs one action.
//   WixInstallBAHost <extension.dll> <extension type> [--layout <Layout.xml>] [--action Install] [--display None]
//       [--related-msi <package>,<product code>,<version>,<operation>] [--related-bundle <id>,<version>,<operation>]
//       [--approved-exe <id>=<path>] [<VARIABLE>=<value> ...]
using System;
using System.Reflection;
using System.Runtime.InteropServices;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;
using WixInstallBA;

namespace WixInstallBAHost
{
    public static class Program
    {
        // The engine's command as Burn lays it out in memory (BOOTSTRAPPER_COMMAND).
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        struct NativeCommand
        {
            public LaunchAction action;
            public Display display;
            public Restart restart;
            [MarshalAs(UnmanagedType.LPWStr)] public string commandLine;
            public int cmdShow;
            public ResumeType resume;
            public IntPtr splashScreen;
            public RelationType relation;
            [MarshalAs(UnmanagedType.Bool)] public bool passthrough;
            [MarshalAs(UnmanagedType.LPWStr)] public string layoutDirectory;
        }

        /// <summary>Creates the bootstrapper application over the engine, as Burn's managed host does.</summary>
        public static WixInstallBA.WixInstallBA CreateApplication(BurnEngine engine, LaunchAction action, Display display)
        {
            var native = new NativeCommand { action = action, display = display, commandLine = string.Empty, layoutDirectory = string.Empty };
            IntPtr memory = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(NativeCommand)));
            try
            {
                Marshal.StructureToPtr(native, memory, false);
                var command = (Command)Marshal.PtrToStructure(memory, typeof(Command));
                engine.Application = new BootstrapperApplicationFactory().Create(engine, ref command);
            }
            finally
            {
                Marshal.DestroyStructure(memory, typeof(NativeCommand));
                Marshal.FreeHGlobal(memory);
            }
            return (WixInstallBA.WixInstallBA)engine.Application;
        }

        /// <summary>Loads the extension class from its assembly and lets it register with the application.</summary>
        public static IBeBootstrapperApplication RegisterExtension(BootstrapperApplication application, string assemblyPath, string typeName)
        {
            var type = Assembly.LoadFrom(assemblyPath).GetType(typeName, true);
            var extension = (IBeBootstrapperApplication)Activator.CreateInstance(type, true);
            extension.Register(application);
            return extension;
        }

        /// <summary>Runs the application's one action (startup: detect, plan, apply), waits for it to quit, then shuts it down.</summary>
        public static void Run(BurnEngine engine)
        {
            engine.Application.OnStartup();
            engine.Quitted.WaitOne();
            engine.Application.OnShutdown();
        }

        static RelatedProduct Related(string value, bool msi)
        {
            var parts = value.Split(',');
            int i = msi ? 2 : 1;
            return new RelatedProduct
            {
                Id = parts[0],
                ProductCode = msi ? parts[1] : parts[0],
                Version = new Version(parts[i]),
                Operation = (RelatedOperation)Enum.Parse(typeof(RelatedOperation), parts[i + 1], true)
            };
        }

        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: WixInstallBAHost <extension.dll> <extension type> [--layout <file>] [--action <action>] [--display <display>] "
                    + "[--related-msi <package>,<product code>,<version>,<operation>] [--related-bundle <id>,<version>,<operation>] [--approved-exe <id>=<path>] [<VARIABLE>=<value> ...]");
                return 2;
            }
            var engine = new BurnEngine();
            string layout = null;
            var action = LaunchAction.Install;
            var display = Display.None;
            for (int i = 2; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--layout": layout = args[++i]; break;
                    case "--action": action = (LaunchAction)Enum.Parse(typeof(LaunchAction), args[++i], true); break;
                    case "--display": display = (Display)Enum.Parse(typeof(Display), args[++i], true); break;
                    case "--related-msi": engine.RelatedMsiPackages.Add(Related(args[++i], true)); break;
                    case "--related-bundle": engine.RelatedBundles.Add(Related(args[++i], false)); break;
                    case "--approved-exe":
                        var exe = args[++i].Split(new[] { '=' }, 2);
                        engine.ApprovedExes[exe[0]] = exe[1];
                        break;
                    default:
                        var variable = args[i].Split(new[] { '=' }, 2);
                        engine.Variables[variable[0]] = variable.Length > 1 ? variable[1] : string.Empty;
                        break;
                }
            }

            var application = CreateApplication(engine, action, display);
            if (layout != null) application.LoadLayout(layout);
            RegisterExtension(application, args[0], args[1]);
            Run(engine);

            Console.WriteLine("Variables:");
            foreach (var variable in engine.Variables)
                Console.WriteLine("  " + variable.Key + "=" + variable.Value);
            return engine.ExitCode ?? 0;
        }
    }
}
