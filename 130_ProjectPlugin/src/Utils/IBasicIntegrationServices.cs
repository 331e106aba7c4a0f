/*
 * Contract for document integration: enabling and connection state, opening and locating documents
 * by odmaid, saving the active document, and a flag for a running command.
 */
namespace ProjectPlugin.Utils
{
    public interface IBasicIntegrationServices
    {
        bool IntegrationEnabled { get; set; }
        void OpenDocument( string odmaid, bool readOnly );
        bool IsConnected { get; }
        string GetLocalPathByOdmaid( string odmaid );
        string WorkingDirectory { get; }
        void SaveOrSyncActiveDocument();
        bool CommandInProgress { get; set; }
    }
}
