// Stand-in for the maker's bootstrapper application (WixInstallBA): the setup model over the Burn engine's variables.
using System;
using Microsoft.Tools.WindowsInstallerXml.Bootstrapper;

namespace WixInstallBA
{
    public delegate void BundlePropertyChanged(object sender, string propertyName, string propertyValue);

    public class SetupModel
    {
        readonly BootstrapperApplication m_application;
        LaunchAction m_plannedAction = LaunchAction.Unknown;

        public SetupModel(BootstrapperApplication application)
        {
            m_application = application;
            LayoutSettings = new LayoutSettings();
        }

        public event BundlePropertyChanged BundlePropertyChanged;

        public event EventHandler<LaunchAction> PlannedActionChanged;

        public Engine Engine => m_application.Engine;

        public Command Command => m_application.Command;

        public LayoutSettings LayoutSettings { get; set; }

        /// <summary>True when the layout's property IsWin64Bundle says yes: the bundle installs 64-bit packages.</summary>
        public bool IsWin64Bundle => LayoutUtil.StrValueInterpreter.YesNoToBool(LayoutSettings.Properties.Find(p => p.Id == "IsWin64Bundle")?.Value);

        public LaunchAction PlannedAction
        {
            get => m_plannedAction;
            set
            {
                m_plannedAction = value;
                PlannedActionChanged?.Invoke(this, value);
            }
        }

        /// <summary>Sets the variable; BundlePropertyChanged tells of it where the value changes.</summary>
        public void SetStringVariable(string name, string value)
        {
            bool changed = !Engine.StringVariables.Contains(name) || Engine.StringVariables[name] != value;
            Engine.StringVariables[name] = value;
            if (changed) BundlePropertyChanged?.Invoke(this, name, value);
        }

        /// <summary>The variable's value, or an empty string where the engine has none.</summary>
        public string SafeStringVariable(string name)
        {
            return Engine.StringVariables.Contains(name) ? Engine.StringVariables[name] ?? string.Empty : string.Empty;
        }

        public string ExpandStringVariables(string text)
        {
            return string.IsNullOrEmpty(text) ? string.Empty : Engine.FormatString(text);
        }
    }
}
