/*
 * Services the presentation layer calls for export: folder and file selection, folder-to-moniker
 * lookup, and enabling the hook.
 */
namespace CivilDataShortcut.Presentation
{
    public interface IExportServices
    {
        PwDialogResult SelectFolder(string intialPath, bool fetchFolderContent, out string selectedPath);

        string IntegrateFileSelection();

        void Reset();
        
        string GetDmsMonikerByFolderPath(string localPath);

        bool IsIntegrationEnabled();
        void EnableHook();
        void DisableHook();
    }
}
