/*
 * Declares the integration services: an enable flag, connection state, opening and local-path
 * lookup by odmaid, saving or syncing the active document, and the outcomes an open attempt can
 * report.
 */
using PwdiProject;
using PwdiProjectPresentation;


namespace ProjectPlugin.Utils
{
    public interface IBasicIntegrationServices
    {
        bool IntegrationEnabled { get; set; }


        void OpenDocument(string odmaid, bool readOnly);
        bool IsConnected { get; }
        string GetLocalPathByOdmaid(string odmaid);
        string WorkingDirectory { get; }

        void SaveOrSyncActiveDocument();

        bool CommandInProgress { get; set; }

        bool DoNotPerformOpenCloseEvents { get; }

        bool ARI_SkipEventsProcessing { get; set; }

    }


    enum OpenResult
    {
        Undefined,
        IntegrationIsDisabled,
        CannotResolveDocument,
        ConnectedToOtherDatasource,
        Ok,
        Fail
    }
}
