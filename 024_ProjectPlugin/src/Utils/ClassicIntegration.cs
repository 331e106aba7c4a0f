/*
 * Wraps the DMS integration service used from Revit: it opens a DMS document after checking that
 * the integration is enabled and points at the same working folder. It also provides two
 * disposable scopes, each switching one service flag and putting back the earlier value on
 * Dispose. In nested using blocks the scopes restore in reverse order, so each leaves its flag as
 * it found it.
 */
using System;
using DmsApi;

namespace ProjectPlugin.Utils
{
    static class ClassicIntegration
    {
        /// <summary>
        /// The checks run in order. The disabled check comes first and is skipped when
        /// failIfDisabled is false. Then, only while connected, the odmaid must resolve to a local
        /// path whose working folder matches the current one. When not connected, the document is
        /// opened with no checks. Any exception is logged and returned as Fail instead of thrown.
        /// </summary>
        internal static OpenResult TryOpenDocument(string odmaid, bool readOnly, bool failIfDisabled = true)
        {
            if (failIfDisabled && !IsEnabled) return OpenResult.IntegrationIsDisabled;
            try
            {
                if (IntegrationServices.Basic.IsConnected)
                {
                    var currentFolder = IntegrationServices.Basic.WorkingDirectory;
                    var localPath = IntegrationServices.Basic.GetLocalPathByOdmaid(odmaid);
                    if (string.IsNullOrEmpty(localPath))
                        return OpenResult.CannotResolveDocument;

                    var testFolder = localPath.GetWorkingFolderLwr();
                    // The current directory is lower-cased before an ordinal comparison with the
                    // folder computed from the local path; a mismatch means the service is on
                    // another data source.
                    if (!string.Equals(currentFolder.ToLower(), testFolder))
                        return OpenResult.ConnectedToOtherDatasource;
                }
                IntegrationServices.Basic.OpenDocument(odmaid, readOnly);
            }
            catch (Exception e)
            {
                Dms.Provider.WriteError("Cannot open document in revit integration cause:" + e.Message);
                return OpenResult.Fail;
            }
            return OpenResult.Ok;
        }
        internal static bool IsEnabled
        {
            get { return IntegrationServices.Basic.IntegrationEnabled; }
        }
        internal class Disable : IDisposable
        {
            private readonly bool _oldIsEnabled;
            internal Disable()
            {
                // Saves the value before switching it off so Dispose restores it, which keeps an
                // enclosing Disable scope's state intact.
                _oldIsEnabled = IntegrationServices.Basic.IntegrationEnabled;
                IntegrationServices.Basic.IntegrationEnabled = false;
            }

            public void Dispose()
            {
                IntegrationServices.Basic.IntegrationEnabled = _oldIsEnabled;
            }
        }
        internal class RaiseSkipEventsProcessingFlag : IDisposable
        {
            bool _oldValue;
            internal RaiseSkipEventsProcessingFlag()
            {
                // Same save-and-restore pattern as Disable, here raising the skip flag for the
                // lifetime of the scope.
                _oldValue = IntegrationServices.Basic.ARI_SkipEventsProcessing;
                IntegrationServices.Basic.ARI_SkipEventsProcessing = true;
            }

            public void Dispose()
            {
                IntegrationServices.Basic.ARI_SkipEventsProcessing = _oldValue;
            }
        }
    }
}
