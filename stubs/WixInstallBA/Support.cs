// Stand-in for the maker's bootstrapper application (WixInstallBA): its small helpers (registry views, yes/no
// values, property-change base, command).
using System;
using System.ComponentModel;
using System.Windows.Input;
using Microsoft.Win32;

namespace WixInstallBA
{
    public enum REGOPTIONS
    {
        KEY_READ = 0x20019
    }

    /// <summary>A registry key in an explicit 32- or 64-bit view.</summary>
    public sealed class RegistryKeyX : IDisposable
    {
        readonly RegistryKey m_key;

        RegistryKeyX(RegistryKey key) { m_key = key; }

        public static RegistryKeyX LocalMachine32 => new RegistryKeyX(RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32));

        public static RegistryKeyX LocalMachine64 => new RegistryKeyX(RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64));

        /// <summary>The sub key, or null where it does not exist.</summary>
        public RegistryKeyX OpenSubKey(string name, REGOPTIONS options)
        {
            var key = m_key.OpenSubKey(name, false);
            return key == null ? null : new RegistryKeyX(key);
        }

        public object GetValue(string name) => m_key.GetValue(name);

        public void Dispose() => m_key.Dispose();
    }

    public class SetupNotifyPropertyChanged : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }

    public class RelayCommand : ICommand
    {
        readonly Action<object> m_execute;

        public RelayCommand(Action<object> execute) { m_execute = execute; }

        public event EventHandler CanExecuteChanged;

        public bool CanExecute(object parameter) => true;

        public void Execute(object parameter) => m_execute(parameter);
    }
}

namespace WixInstallBA.LayoutUtil
{
    public static class StrValueInterpreter
    {
        /// <summary>"yes", "true" and "1" (any case) are true; anything else is false.</summary>
        public static bool YesNoToBool(this string value)
        {
            value = value?.Trim();
            return string.Equals(value, "yes", StringComparison.OrdinalIgnoreCase)
                || string.Equals(value, "true", StringComparison.OrdinalIgnoreCase) || value == "1";
        }

        public static string BoolToYesNo(this bool value) => value ? "yes" : "no";
    }
}
