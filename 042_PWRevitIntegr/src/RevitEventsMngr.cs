/*
 * Subscribes a set of handler methods to Revit application and UI events, and reacts to task
 * dialog codes by setting flags on the shared RevitPlugin.Instance object. Each delegate is kept
 * in a field so that RemoveEventHandlers can detach the same instances that AddEventHandlers
 * attached. The idling delegate is built but not attached in AddEventHandlers. It is exposed
 * through IdlingDelegate, and its handler detaches itself once it has dealt with a document whose
 * references changed. RevitCustomCMDHandler is a WPF ICommand for custom ribbon buttons:
 * CanExecute runs a chain of plugin-state, window-lock, command-id and button-caption checks, and
 * Execute hands the click to a CustomRibbonItemHandler.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Threading;
using System.Runtime.InteropServices;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;

using UIFramework;
using UIFrameworkServices;
using System.Windows;
using System.Windows.Input;

namespace PWRevitIntegr
{
    public partial class RevitEventsMngr : IDisposable
    {
        #region Private fields
        /// <summary>
        /// Each field holds the delegate instance passed to += in AddEventHandlers, so
        /// RemoveEventHandlers can pass the same instance back to -= on the same event source.
        /// </summary>
        private EventHandler<ApplicationClosingEventArgs> m_pApplicationClosingDelegate;
        private EventHandler<DialogBoxShowingEventArgs> m_pDialogBoxShowingDelegate;
        private EventHandler<DocumentClosedEventArgs> m_pDocumentClosedDelegate;
        private EventHandler<DocumentClosingEventArgs> m_pDocumentClosingDelegate;
        private EventHandler<DocumentCreatedEventArgs> m_pDocumentCreatedDelegate;
        private EventHandler<DocumentCreatingEventArgs> m_pDocumentCreatingDelegate;
        private EventHandler<DocumentOpenedEventArgs> m_pDocumentOpenedDelegate;
        private EventHandler<DocumentOpeningEventArgs> m_pDocumentOpeningDelegate;
        private EventHandler<DocumentPrintedEventArgs> m_pDocumentPrintedDelegate;
        private EventHandler<DocumentPrintingEventArgs> m_pDocumentPrintingDelegate;
        private EventHandler<DocumentSavedEventArgs> m_pDocumentSavedDelegate;
        private EventHandler<DocumentSavingEventArgs> m_pDocumentSavingDelegate;
        private EventHandler<DocumentSavedAsEventArgs> m_pDocumentSavedAsDelegate;
        private EventHandler<DocumentSavingAsEventArgs> m_pDocumentSavingAsDelegate;
        private EventHandler<DocumentSynchronizedWithCentralEventArgs> m_pDocumentSynchronizedWithCentralDelegate;
        private EventHandler<DocumentSynchronizingWithCentralEventArgs> m_pDocumentSynchronizingWithCentralDelegate;
        private EventHandler<FileExportedEventArgs> m_pFileExportedDelegate;
        private EventHandler<FileExportingEventArgs> m_pFileExportingDelegate;
        private EventHandler<FileImportedEventArgs> m_pFileImportedDelegate;
        private EventHandler<FileImportingEventArgs> m_pFileImportingDelegate;
        /// <summary>
        /// AddEventHandlers sets this to null and never subscribes it, so the null check in
        /// RemoveEventHandlers skips the ViewActivated removal.
        /// </summary>
        private EventHandler<ViewActivatedEventArgs> m_pViewActivatedDelegate;
        private EventHandler<ViewActivatingEventArgs> m_pViewActivatingDelegate;
        private EventHandler<ViewPrintedEventArgs> m_pViewPrintedDelegate;
        private EventHandler<ViewPrintingEventArgs> m_pViewPrintingDelegate;
        /// <summary>
        /// Created in AddEventHandlers but not subscribed there; it is handed out through
        /// IdlingDelegate, and RevitIdlingHandler removes it from GetEventsInfoEx().Idling.
        /// </summary>
        private EventHandler<IdlingEventArgs> m_pRevitIdlingDelegate;
        private EventHandler<ApplicationInitializedEventArgs> m_pApplicationInitializedDelegate;
        #endregion

        #region Private Methods
        /// <summary>
        /// Sets IsCommandFailed only for the two worksets and central-model error dialog codes; any
        /// other code leaves the plugin state unchanged.
        /// </summary>
        private int ProcessAnyErrorMessages(string sDlgCode)
        {
            if (sDlgCode == "TaskDialog_Worksets_Errors" ||
                sDlgCode == "TaskDialog_Cannot_Find_Central_Model"
               )
               RevitPlugin.Instance.IsCommandFailed = true;
            // The result is 0 for every code, whether or not the failure flag was set.
            return 0;
        }
        
        /// <summary>
        /// Decides the outcome of a create-local-copy dialog and records it in
        /// CreateLocalCopyFromRecentList and OpenFromDiskOrRecentListStarted. A stored "1" setting
        /// for the confirm dialog skips the UI and returns Ok. In every other case the standard
        /// task dialog is shown and its raw result is returned.
        /// </summary>
        private int ProcessCreateLocalCopyFromRecentList(string sDlgCode)
        {
            Dictionary<string, ShortcutItem> mCommands = new Dictionary<string, ShortcutItem>(ShortcutsHelper.Commands);
            
            if (sDlgCode.Equals("TaskDialog_Confirm_Create_New_Local"))
            {
                // The value is read from the Revit settings under section "DNSM" with the dialog
                // code as key. For example, "1" sets both flags and returns Ok without showing
                // anything, while an empty, missing or "0" value falls through to showing the
                // dialog.
                string value = Utils.GetRevitSettingValue("DNSM", "TaskDialog_Confirm_Create_New_Local");
                if (!String.IsNullOrEmpty(value) && value.Equals("1"))
                {
                    RevitPlugin.Instance.CreateLocalCopyFromRecentList = true;
                    RevitPlugin.Instance.OpenFromDiskOrRecentListStarted = true;
                    return (int)TaskDialogResult.Ok;
                }
            }
            
            // Stays empty for every code except TaskDialog_File_Name_In_Use, so those other
            // dialogs are shown with no placeholder substitutions.
            Dictionary<string, string> valuesToReplace = new Dictionary<string, string>();

            if (sDlgCode.Equals("TaskDialog_File_Name_In_Use"))
            {
                // The ProjectPath setting supplies the default folder offered in the
                // file-name-in-use dialog.
                string defaultPath = Utils.GetRevitSettingValue("Directories", "ProjectPath");

                valuesToReplace["file_name"] = String.Empty;
                // Environment variables are expanded first, so a stored "%USERPROFILE%\Documents"
                // is shown as the real folder path. A missing setting yields an empty string
                // rather than null.
                valuesToReplace["default_local_path"] = String.IsNullOrEmpty(defaultPath) ? String.Empty : Environment.ExpandEnvironmentVariables(defaultPath);
            }

            // Events from dialogs should be ignored
            RevitPlugin.Instance.DoNotPerformShowDlgEvent = true;
        
            int res = (int)TaskDialogService.showStdTaskDialog(sDlgCode, valuesToReplace, false);
        
            // The flag is cleared as soon as the dialog returns, so dialogs raised after this one
            // are processed again.
            RevitPlugin.Instance.DoNotPerformShowDlgEvent = false;

            // Only Cancel counts as backing out. Ok, Yes, No or any other result sets both flags
            // to true, and Cancel sets both to false.
            RevitPlugin.Instance.CreateLocalCopyFromRecentList = (TaskDialogResult.Cancel == (TaskDialogResult)res) ? false : true;

            RevitPlugin.Instance.OpenFromDiskOrRecentListStarted = (TaskDialogResult.Cancel == (TaskDialogResult)res) ? false : true;

            return res;
        }

        #region Revit Event handlers
        /// <summary>
        /// Fires on every Idling tick but does nothing until DocumentWhereReferenceChanged2 holds a
        /// document. It then asks that document which references changed via
        /// AskReloadReferences(false), passes the result to ShowChangedReferences, and clears the
        /// field so a later tick does not process the same document again.
        /// </summary>
        private void RevitIdlingHandler(System.Object sender, IdlingEventArgs e)
        {
            if (null != RevitPlugin.Instance.DocumentWhereReferenceChanged2)
            {
                // Detaching first means later Idling ticks stop calling this handler, so the
                // reference check runs once per subscription of IdlingDelegate.
                RevitPlugin.Instance.GetEventsInfoEx().Idling -= m_pRevitIdlingDelegate;

                RevitPlugin.Instance.ShowChangedReferences(RevitPlugin.Instance.DocumentWhereReferenceChanged2.AskReloadReferences(false));

                RevitPlugin.Instance.DocumentWhereReferenceChanged2 = null;
            }
        }
        #endregion

        #endregion

        #region Public methods

        /// <summary>
        /// ApplicationClosing, DialogBoxShowing and ViewActivating are subscribed through
        /// GetEventsInfoEx(), and the rest through GetEventsInfo(). RemoveEventHandlers uses the
        /// same source for each event, so the two methods must be changed together when an event is
        /// added or moved.
        /// </summary>
        public void AddEventHandlers()
        {
            // Add event handlers for Revit's events

            m_pApplicationClosingDelegate = new EventHandler<ApplicationClosingEventArgs>(ApplicationClosingHandler);
            RevitPlugin.Instance.GetEventsInfoEx().ApplicationClosing += m_pApplicationClosingDelegate;

            m_pDialogBoxShowingDelegate = new EventHandler<DialogBoxShowingEventArgs>(DialogBoxShowingHandler);
            RevitPlugin.Instance.GetEventsInfoEx().DialogBoxShowing += m_pDialogBoxShowingDelegate;

            m_pDocumentClosedDelegate = new EventHandler<DocumentClosedEventArgs>(DocumentClosedHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentClosed += m_pDocumentClosedDelegate;

            m_pDocumentClosingDelegate = new EventHandler<DocumentClosingEventArgs>(DocumentClosingHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentClosing += m_pDocumentClosingDelegate;

            m_pDocumentCreatedDelegate = new EventHandler<DocumentCreatedEventArgs>(DocumentCreatedHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentCreated += m_pDocumentCreatedDelegate;

            m_pDocumentCreatingDelegate = new EventHandler<DocumentCreatingEventArgs>(DocumentCreatingHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentCreating += m_pDocumentCreatingDelegate;

            m_pDocumentOpeningDelegate = new EventHandler<DocumentOpeningEventArgs>(DocumentOpeningHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentOpening += m_pDocumentOpeningDelegate;

            m_pDocumentPrintedDelegate = new EventHandler<DocumentPrintedEventArgs>(DocumentPrintedHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentPrinted += m_pDocumentPrintedDelegate;

            m_pDocumentPrintingDelegate = new EventHandler<DocumentPrintingEventArgs>(DocumentPrintingHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentPrinting += m_pDocumentPrintingDelegate;

            m_pDocumentSavingDelegate = new EventHandler<DocumentSavingEventArgs>(DocumentSavingHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentSaving += m_pDocumentSavingDelegate;

            m_pDocumentSavedAsDelegate = new EventHandler<DocumentSavedAsEventArgs>(DocumentSavedAsHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentSavedAs += m_pDocumentSavedAsDelegate;

            m_pDocumentSavingAsDelegate = new EventHandler<DocumentSavingAsEventArgs>(DocumentSavingAsHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentSavingAs += m_pDocumentSavingAsDelegate;

            m_pDocumentSynchronizedWithCentralDelegate = new EventHandler<DocumentSynchronizedWithCentralEventArgs>(DocumentSynchronizedWithCentralHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentSynchronizedWithCentral += m_pDocumentSynchronizedWithCentralDelegate;

            m_pDocumentSynchronizingWithCentralDelegate = new EventHandler<DocumentSynchronizingWithCentralEventArgs>(DocumentSynchronizingWithCentralHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentSynchronizingWithCentral += m_pDocumentSynchronizingWithCentralDelegate;

            m_pFileExportedDelegate = new EventHandler<FileExportedEventArgs>(FileExportedHandler);
            RevitPlugin.Instance.GetEventsInfo().FileExported += m_pFileExportedDelegate;

            m_pFileExportingDelegate = new EventHandler<FileExportingEventArgs>(FileExportingHandler);
            RevitPlugin.Instance.GetEventsInfo().FileExporting += m_pFileExportingDelegate;

            m_pFileImportedDelegate = new EventHandler<FileImportedEventArgs>(FileImportedHandler);
            RevitPlugin.Instance.GetEventsInfo().FileImported += m_pFileImportedDelegate;

            m_pFileImportingDelegate = new EventHandler<FileImportingEventArgs>(FileImportingHandler);
            RevitPlugin.Instance.GetEventsInfo().FileImporting += m_pFileImportingDelegate;

            // ViewActivated is not subscribed; the field is nulled so RemoveEventHandlers can tell
            // that nothing needs detaching.
            m_pViewActivatedDelegate = null;
            m_pViewActivatingDelegate = new EventHandler<ViewActivatingEventArgs>(ViewActivatingHandler);
            RevitPlugin.Instance.GetEventsInfoEx().ViewActivating += m_pViewActivatingDelegate;

            m_pViewPrintedDelegate = new EventHandler<ViewPrintedEventArgs>(ViewPrintedHandler);
            RevitPlugin.Instance.GetEventsInfo().ViewPrinted += m_pViewPrintedDelegate;

            m_pViewPrintingDelegate = new EventHandler<ViewPrintingEventArgs>(ViewPrintingHandler);
            RevitPlugin.Instance.GetEventsInfo().ViewPrinting += m_pViewPrintingDelegate;

            m_pDocumentOpenedDelegate = new EventHandler<DocumentOpenedEventArgs>(DocumentOpenedHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentOpened += m_pDocumentOpenedDelegate;

            m_pDocumentSavedDelegate = new EventHandler<DocumentSavedEventArgs>(DocumentSavedHandler);
            RevitPlugin.Instance.GetEventsInfo().DocumentSaved += m_pDocumentSavedDelegate;

            // Only the delegate is created here, so Idling callbacks start only when a caller
            // subscribes IdlingDelegate.
            m_pRevitIdlingDelegate = new EventHandler<IdlingEventArgs>(RevitIdlingHandler);

            m_pApplicationInitializedDelegate = new EventHandler<ApplicationInitializedEventArgs>(ApplicationInitializedHandler);
            RevitPlugin.Instance.GetEventsInfo().ApplicationInitialized += m_pApplicationInitializedDelegate;
        }

        /// <summary>
        /// Detaches the delegates stored by AddEventHandlers from the same event sources they were
        /// attached to. The idling delegate is not touched here; it is removed by
        /// RevitIdlingHandler.
        /// </summary>
        public void RemoveEventHandlers()
        {
            // Remove Revit event handlers

            RevitPlugin.Instance.GetEventsInfoEx().ApplicationClosing -= m_pApplicationClosingDelegate;
            RevitPlugin.Instance.GetEventsInfoEx().DialogBoxShowing -= m_pDialogBoxShowingDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentClosed -= m_pDocumentClosedDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentClosing -= m_pDocumentClosingDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentCreated -= m_pDocumentCreatedDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentCreating -= m_pDocumentCreatingDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentOpening -= m_pDocumentOpeningDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentPrinted -= m_pDocumentPrintedDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentPrinting -= m_pDocumentPrintingDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentSaving -= m_pDocumentSavingDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentSavedAs -= m_pDocumentSavedAsDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentSavingAs -= m_pDocumentSavingAsDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentSynchronizedWithCentral -= m_pDocumentSynchronizedWithCentralDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentSynchronizingWithCentral -= m_pDocumentSynchronizingWithCentralDelegate;
            RevitPlugin.Instance.GetEventsInfo().FileExported -= m_pFileExportedDelegate;
            RevitPlugin.Instance.GetEventsInfo().FileExporting -= m_pFileExportingDelegate;
            RevitPlugin.Instance.GetEventsInfo().FileImported -= m_pFileImportedDelegate;
            RevitPlugin.Instance.GetEventsInfo().FileImporting -= m_pFileImportingDelegate;
            // This guard is needed because AddEventHandlers leaves this field null.
            if (null != m_pViewActivatedDelegate)
                RevitPlugin.Instance.GetEventsInfoEx().ViewActivated -= m_pViewActivatedDelegate;
            RevitPlugin.Instance.GetEventsInfoEx().ViewActivating -= m_pViewActivatingDelegate;
            RevitPlugin.Instance.GetEventsInfo().ViewPrinted -= m_pViewPrintedDelegate;
            RevitPlugin.Instance.GetEventsInfo().ViewPrinting -= m_pViewPrintingDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentOpened -= m_pDocumentOpenedDelegate;
            RevitPlugin.Instance.GetEventsInfo().DocumentSaved -= m_pDocumentSavedDelegate;
            RevitPlugin.Instance.GetEventsInfo().ApplicationInitialized -= m_pApplicationInitializedDelegate;
        }

        /// <summary>
        /// Gives callers the same delegate instance that RevitIdlingHandler later removes, so
        /// subscribing through this property lets the self-removal succeed.
        /// </summary>
        public EventHandler<IdlingEventArgs> IdlingDelegate
        {
            get { return m_pRevitIdlingDelegate; }
        }

        #endregion

        #region IDisposable Members

        
        /// <summary>
        /// Dispose(bool) does no work, so disposing the manager does not detach any event;
        /// RemoveEventHandlers has to be called separately.
        /// </summary>
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose(bool bDisposing)
        {
        }

        public void Dispose()
        {
            // Standard dispose pattern: dispose managed state, then tell the GC that no finalizer
            // run is needed for this object.
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

    }

    /// <summary>
    /// Connects custom ribbon buttons to WPF commanding: the ribbon queries CanExecute to enable a
    /// button and calls Execute on a click, which is passed on to CustomRibbonItemHandler.
    /// </summary>
    public class RevitCustomCMDHandler : ICommand
    {
        private CustomRibbonItemHandler m_Handler = null;
        /// <summary>
        /// Set to false only while Execute runs, so CanExecute on this instance answers false for
        /// the duration of a click.
        /// </summary>
        private Boolean m_bCanExecute;

        public RevitCustomCMDHandler()
        {
            m_bCanExecute = true;
            m_Handler = new CustomRibbonItemHandler();
        }
        /// <summary>
        /// The bool result is marshalled as a single byte.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public virtual unsafe bool CanExecute(object parameter)
        {
            // Checks run in a fixed order, and the first one that decides the result returns.
            // Plugin busy or window lock comes first, then ribbon item type and command id. Next
            // come buttons that need no active document, then the active-document and integration
            // checks, and finally per-button rules. A caption matching none of the rules gets
            // false.
            if (m_bCanExecute == true)
            {
                // Every button is disabled while a command is in progress or open/close events are
                // suppressed.
                if (RevitPlugin.Instance.CommandInProgress ||
                    RevitPlugin.Instance.DoNotPerformOpenCloseEvents
                   )
                    return false;


                RevitPlugin.Instance.GetRevitWndHandler();

                if (RevitGlobals.IsRevitWndLocked)
                    return false;

                // The item must be a RibbonItem whose command id ExternalCommandHelper accepts
                // before its caption is examined.
                Autodesk.Windows.RibbonItem pRiabbonItem = parameter as Autodesk.Windows.RibbonItem;
                if (pRiabbonItem == null)
                    return false;
                if (!ExternalCommandHelper.CanExecute(ControlHelper.GetCommandId(pRiabbonItem)))
                    return false;

                // The later rules compare the item's Text against localized button captions, so
                // only RibbonCommandItem instances can be enabled.
                Autodesk.Windows.RibbonCommandItem pRiabbonCommandItem = parameter as Autodesk.Windows.RibbonCommandItem;
                if (pRiabbonCommandItem == null)
                    return false;

                // These buttons need no active document. For example, Help and Options are enabled
                // with no document open, and Open Local Project is enabled this early only when
                // integration is on.
                if ((pRiabbonCommandItem.Text == DS.LocalizedStrings.RibbonBtnOpenLocalProject && DS.DocStorage.Instance.IntegrationEnabled) ||
                    pRiabbonCommandItem.Text == DS.LocalizedStrings.RibbonBtnOpt ||
                    pRiabbonCommandItem.Text == DS.LocalizedStrings.RibbonBtnHelp)
                    return true;

                // The enable/disable integration buttons take their state from
                // RevitUI.UpdateIntegrationState instead of from the active document.
                if (pRiabbonCommandItem.Text == DS.LocalizedStrings.RibbonBtnEnableIntegration ||
                    pRiabbonCommandItem.Text == DS.LocalizedStrings.RibbonBtnDisableIntegration)
                    return RevitUI.UpdateIntegrationState();

                // Every rule from here on needs an active document, and integration must also be
                // enabled.
                DS.DsDocument pDsActiveDocument = Utils.GetActiveDsDocument();
                if (pDsActiveDocument == null)
                    return false;

                if (!DS.DocStorage.Instance.IntegrationEnabled)
                    return false;

                if (pRiabbonCommandItem.Text == DS.LocalizedStrings.RibbonBtnReloadXref)
                    return RevitUI.IsReloadLinksEnabled(pDsActiveDocument);

                // Update Server Copy is enabled only for a remote document that is writable and
                // whose type is not Unsupported. A read-only remote document therefore falls
                // through to false.
                if (pRiabbonCommandItem.Text == DS.LocalizedStrings.RibbonBtnUpdateServerCopy &&
                    pDsActiveDocument.IsRemote &&
                    !pDsActiveDocument.IsReadOnly &&
                    pDsActiveDocument.DocType != DS.DocType.Unsupported
                   )
                    return true;

                // Document Properties is enabled for any remote document, or for a local one whose
                // type is FamilyProject.
                if (pRiabbonCommandItem.Text == DS.LocalizedStrings.RibbonBtnDocProp)
                {
                    if (pDsActiveDocument.IsRemote)
                        return true;

                    if (pDsActiveDocument.DocType == DS.DocType.FamilyProject)
                        return true;
                }

                if (pRiabbonCommandItem.Text == DS.LocalizedStrings.RibbonBtnOpenLocalProject)
                {
                        return true;
                }
            }
            return false;
        }

        /// <summary>
        /// The flag is lowered around the handler call so that CanExecute queries made while the
        /// handler runs report false, and it is raised again once the handler returns.
        /// </summary>
        public virtual void Execute(object parameter)
        {
            m_bCanExecute = false;
            m_Handler.Execute(parameter);
            m_bCanExecute = true;
        }

        // Events
        public virtual event EventHandler CanExecuteChanged;
    }
}
