namespace CivilDataShortcut
{
    internal static partial class Module1
    {
        /// <summary>
        /// Releases the module's integration on unload: the WPF window hooks and the DMS services that the module
        /// handed to the data-shortcut library.
        /// </summary>
        internal static void ReleaseIntegration()
        {
            Presentation.WpfWindowHookListener.Hooks.Clear();
            WDManager.Dms = null;
        }
    }
}
