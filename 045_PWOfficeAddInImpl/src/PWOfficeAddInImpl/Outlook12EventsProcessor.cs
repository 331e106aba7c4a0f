/*
 * Connects Outlook to the m_integrator document store. Users can save a whole Outlook item or its
 * attachments as new integrator documents, attach an integrator document to an item, and insert a
 * link to one. Ribbon clicks reach PWButtonClicked. It takes the inspector from control.Context,
 * wraps the item in OutlookItemWrapper, and hands it to DoSaveItem, DoSaveAttachments,
 * DoInsertAttachment or OnInsertPWMoniker. Explorer wrappers created in OnNewExplorer raise their
 * own events, which reach the same save routines. InitializeApplication must run first, because
 * CustomRibbonUI reads m_application. The two wrapper lists hold each window wrapper from its
 * creation until its close event.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;
using Microsoft.Office.Interop.Outlook;
using pwintegrator.Interop;

namespace PWOfficeAddInImpl
{
	/// <summary>
	/// Outlook 2007 implementation
	/// </summary>
	internal partial class Outlook12EventsProcessor : EventsProcessor
	{
		/// <summary>
		/// Sets the application identifier inherited from EventsProcessor.
		/// </summary>
		public Outlook12EventsProcessor()
		{
            m_applicationID = "PW MS Outlook";
		}

		/// <summary>
		/// Accepts only an Outlook Application object whose Version string begins with "12.0".
		/// Anything else throws EventsProcessorInitializationException, and m_application stays
		/// null.
		/// </summary>
		protected virtual void InitializeApplication(Object officeApplication)
		{
            using (ScopesLogger logger = new ScopesLogger()) {
            Microsoft.Office.Interop.Outlook.Application officeApp = officeApplication as Microsoft.Office.Interop.Outlook.Application;
            if (officeApp == null)
				throw new EventsProcessor.EventsProcessorInitializationException("Could not cast officeApplication to Outlook.Application");
            // StartsWith is a plain prefix test, so "12.0.6423.1000" passes while "14.0" and
            // "15.0" are rejected.
            if (!officeApp.Version.StartsWith("12.0"))
                throw new EventsProcessor.EventsProcessorInitializationException(
                    "Outlook.Application version " + officeApp.Version + " is not supported by this processor");

            // Assigned only after both checks pass. CustomRibbonUI dereferences m_application, so
            // it relies on this having run.
            m_application = officeApp;
            }
        }

        /// <summary>
        /// Wrappers for open inspector windows. An entry is added in OnNewInspector and removed in
        /// OnInspectorClosed, so the list holds each wrapper for as long as its window is open.
        /// </summary>
        private List<OutlookInspectorWrapper> m_inspectorWrappers = new List<OutlookInspectorWrapper>();
		/// <summary>
		/// Wrappers for open explorer windows. Entries are added in OnNewExplorer and removed in
		/// OnExplorerClosed.
		/// </summary>
		private List<OutlookExplorerWrapper> m_explorerWrappers = new List<OutlookExplorerWrapper>();
        /// <summary>
        /// Passed as the first argument of NewDocument to ask for creation without a dialog.
        /// DoSaveItem and DoSaveAttachments fall back to 0 when this mode fails.
        /// </summary>
        private const UInt32 ODM_SILENT = 16;
        /// <summary>
        /// Compared with the low 16 bits of a COMException error code from OdmaSaveAs.
        /// </summary>
        private const UInt32 ODM_E_FAIL = 1;
        /// <summary>
        /// Together with ODM_E_APPSELECT, treated in DoSaveAttachments as the user cancelling. It
        /// ends the attachment loop instead of being logged as an error.
        /// </summary>
        private const UInt32 ODM_E_CANCEL = 2;
        /// <summary>
        /// Handled like ODM_E_CANCEL in DoSaveAttachments: not logged as an error, and it stops
        /// saving the remaining attachments.
        /// </summary>
        private const UInt32 ODM_E_APPSELECT = 6;
        private const UInt32 ODM_E_USERINT = 7;

        /// <summary>
        /// Always reports true for Outlook, whatever is open.
        /// </summary>
        public override bool IsAnyPWDocumentOpened()
        {
            return true;
        }

		/// <summary>
		/// Protected so subclasses can read the application object. It is null until
		/// InitializeApplication succeeds.
		/// </summary>
		protected Microsoft.Office.Interop.Outlook.Application m_application = null;
		private Microsoft.Office.Interop.Outlook.Inspectors m_inspectors = null;
		private Microsoft.Office.Interop.Outlook.Explorers m_explorers = null;
        /// <summary>
        /// Type.Missing, passed to Outlook COM methods for optional parameters left at their
        /// defaults, such as in DoInsertAttachment.
        /// </summary>
        private object vtMissing = System.Type.Missing;

		// callback delegate type - notifies about inspector closed
		public delegate void OutlookInspectorWrapper_CloseInspector(OutlookInspectorWrapper sender);

		// callback delegate type - notifies about inspector activated
		public delegate void OutlookInspectorWrapper_InspectorActivated(OutlookInspectorWrapper sender);

        // Inspector wrapper allows handling of individual inspector events
		// generates eventCloseInspector and eventInspectorActivated events
		public partial class OutlookInspectorWrapper
		{
			/// <summary>
			/// Raised with this wrapper as sender. OnNewInspector subscribes OnInspectorClosed,
			/// which unhooks and drops the wrapper.
			/// </summary>
			public event OutlookInspectorWrapper_CloseInspector eventCloseInspector;

			/// <summary>
			/// Raised from OnActivateInspector. OnNewInspector subscribes OnInspectorActivated,
			/// which refreshes the ribbon state.
			/// </summary>
			public event OutlookInspectorWrapper_InspectorActivated eventInspectorActivated;

			private Microsoft.Office.Interop.Outlook.InspectorClass m_inspector;

			/// <summary>
			/// Raises eventInspectorActivated only when there are subscribers. The null test avoids
			/// a NullReferenceException when no handler is attached.
			/// </summary>
			private void OnActivateInspector()
			{
                using (ScopesLogger logger = new ScopesLogger()) {
				if (null != eventInspectorActivated)
					eventInspectorActivated(this);
			}
            }
        }

		// callback delegate types
		private delegate void OutlookExplorerWrapper_CloseExplorer(OutlookExplorerWrapper sender);
		/// <summary>
		/// Carries the explorer whose selection should have its attachments saved. OnNewExplorer
		/// binds it to OnPWSaveAttachmentsFromExplorer.
		/// </summary>
		private delegate void OutlookExplorerWrapper_OnSaveAttachments(Microsoft.Office.Interop.Outlook.ExplorerClass explorer);
		/// <summary>
		/// The ref flag lets the handler tell Outlook whether to suppress its own Save As.
		/// OnPWSaveItemFromExplorer sets it to DoSaveItem's result.
		/// </summary>
		private delegate void OutlookExplorerWrapper_OnSaveAsItem(Microsoft.Office.Interop.Outlook.ExplorerClass explorer,
			ref bool cancelDefault);

        // Explorer wrapper allows handling of individual explorer events
		// generates eventsCloseExplorer, eventSaveAttachments and eventSaveAsItem events
        private partial class OutlookExplorerWrapper
		{
			// events
			public event OutlookExplorerWrapper_CloseExplorer eventCloseExplorer;
			/// <summary>
			/// Raised by OnSaveAttachmentsClick with the wrapped explorer.
			/// </summary>
			public event OutlookExplorerWrapper_OnSaveAttachments eventSaveAttachments;
			/// <summary>
			/// Raised by OnSaveAsClick, which resets cancelDefault to false first.
			/// </summary>
			public event OutlookExplorerWrapper_OnSaveAsItem eventSaveAsItem;

			/// <summary>
			/// The explorer passed to subscribers of both click events.
			/// </summary>
			private Microsoft.Office.Interop.Outlook.ExplorerClass m_explorer;
			/// <summary>
			/// Static, so a single button reference is shared by every OutlookExplorerWrapper
			/// instance rather than held per explorer.
			/// </summary>
			private static Microsoft.Office.Core.CommandBarButton m_saveAsButton = null;
			/// <summary>
			/// Per-explorer button whose click handler is OnSaveAttachmentsClick.
			/// </summary>
			private Microsoft.Office.Core.CommandBarButton m_saveAttachmentsButton;
			private object vtMissing;

			/// <summary>
			/// Forwards the button click to eventSaveAttachments. It leaves cancelDefault
			/// untouched.
			/// </summary>
			private void OnSaveAttachmentsClick(Microsoft.Office.Core.CommandBarButton Ctrl,
				ref bool cancelDefault)
			{
                using (ScopesLogger logger = new ScopesLogger()) {
				if (null != eventSaveAttachments)
					eventSaveAttachments(m_explorer);
                }
			}
			/// <summary>
			/// Starts with cancelDefault false, so Outlook runs its default action unless a
			/// subscriber sets the flag.
			/// </summary>
			private void OnSaveAsClick(Microsoft.Office.Core.CommandBarButton Ctrl,
				ref bool cancelDefault)
			{
                using (ScopesLogger logger = new ScopesLogger()) {
				// Reset before the event is raised, so a handler that does not assign the flag
				// cannot leave a stale true.
				cancelDefault = false;
				if (null != eventSaveAsItem)
					eventSaveAsItem(m_explorer, ref cancelDefault);
            }
		}
        }

        // list of active inspectors
        private void OnNewInspector(Microsoft.Office.Interop.Outlook.Inspector inspector)
        {
            // Wraps each newly opened inspector and subscribes its close and activate events, then
            // keeps the wrapper in m_inspectorWrappers.
            using (ScopesLogger logger = new ScopesLogger()) {
                // The explicit cast throws InvalidCastException if the object is not an
                // InspectorClass. The following null test only covers a null inspector.
                Microsoft.Office.Interop.Outlook.InspectorClass inspectorC = (Microsoft.Office.Interop.Outlook.InspectorClass)inspector;
            if (null == inspectorC) return;
            OutlookInspectorWrapper wrapper = new OutlookInspectorWrapper(inspectorC);
			wrapper.eventCloseInspector += new OutlookInspectorWrapper_CloseInspector(OnInspectorClosed);
			wrapper.eventInspectorActivated += new OutlookInspectorWrapper_InspectorActivated(OnInspectorActivated);
			// The list entry holds the wrapper until OnInspectorClosed removes it.
			m_inspectorWrappers.Add(wrapper);
		}
        }

		/// <summary>
		/// Unsubscribes both handlers before removing the wrapper.
		/// </summary>
		private void OnInspectorClosed(OutlookInspectorWrapper inspectorWrapper)
		{
            using (ScopesLogger logger = new ScopesLogger()) {
				// Removing a freshly created delegate works because delegates compare equal when
				// target and method match. This detaches the handler registered in OnNewInspector.
				inspectorWrapper.eventCloseInspector -= new OutlookInspectorWrapper_CloseInspector(OnInspectorClosed);
				inspectorWrapper.eventInspectorActivated -= new OutlookInspectorWrapper_InspectorActivated(OnInspectorActivated);
				// List.Remove uses reference equality here and is a no-op if the wrapper was
				// already removed.
				m_inspectorWrappers.Remove(inspectorWrapper);
			}
            }

		/// <summary>
		/// Activating an inspector can change whether "AttachmentsSaveToPW" should be enabled, so
		/// the ribbon is refreshed through UpdateRibbonCtls.
		/// </summary>
		private void OnInspectorActivated(OutlookInspectorWrapper inspectorWrapper)
        {
            using (ScopesLogger logger = new ScopesLogger()) {
			UpdateRibbonCtls();
			}
		}

        // list of active explorers
		protected virtual void OnNewExplorer(Microsoft.Office.Interop.Outlook.Explorer explorer)
        {
            // Mirrors OnNewInspector for explorer windows. It also passes m_resManager to the
            // wrapper and routes its two click events to the explorer save handlers.
            using (ScopesLogger logger = new ScopesLogger()) {
                // As with inspectors, the cast throws for a non-ExplorerClass object, and the null
                // test only guards a null argument.
                Microsoft.Office.Interop.Outlook.ExplorerClass explorerC = (Microsoft.Office.Interop.Outlook.ExplorerClass)explorer;
			if (null == explorerC) return;
			OutlookExplorerWrapper wrapper = new OutlookExplorerWrapper(explorerC, m_resManager);
			wrapper.eventCloseExplorer += new OutlookExplorerWrapper_CloseExplorer(OnExplorerClosed);
			wrapper.eventSaveAttachments += new OutlookExplorerWrapper_OnSaveAttachments(OnPWSaveAttachmentsFromExplorer);
			wrapper.eventSaveAsItem += new OutlookExplorerWrapper_OnSaveAsItem(OnPWSaveItemFromExplorer);
			m_explorerWrappers.Add(wrapper);
				}
            }

        /// <summary>
        /// Detaches all three handlers attached in OnNewExplorer, then drops the wrapper from
        /// m_explorerWrappers.
        /// </summary>
        private void OnExplorerClosed(OutlookExplorerWrapper explorerWrapper)
		{
            using (ScopesLogger logger = new ScopesLogger()) {
				explorerWrapper.eventCloseExplorer -= new OutlookExplorerWrapper_CloseExplorer(OnExplorerClosed);
				explorerWrapper.eventSaveAttachments -= new OutlookExplorerWrapper_OnSaveAttachments(OnPWSaveAttachmentsFromExplorer);
				explorerWrapper.eventSaveAsItem -= new OutlookExplorerWrapper_OnSaveAsItem(OnPWSaveItemFromExplorer);
				m_explorerWrappers.Remove(explorerWrapper);
			}
            }

        /// <summary>
        /// Intentionally empty because Outlook has no document-open action. cancelDefault is left
        /// as the caller passed it.
        /// </summary>
        public override void OnDocumentOpen(Microsoft.Office.Core.IRibbonControl control, ref bool cancelDefault)
        {
            // not applicable for Outlook
        }

        /// <summary>
        /// Intentionally empty, for the same reason as OnDocumentOpen.
        /// </summary>
        public override void Open(string documentName, bool readOnly, bool byDDE = false)
        {
           // not applicable for Outlook
        }

        // this function is unsupported
        public override void OnDocumentSave(Microsoft.Office.Core.IRibbonControl control, ref bool cancelDefault)
        {
            // if we are coming here than it is PW Save As from PW Ribbon menu
            // all attachments are only saved when "Save Attachments to PW' (eventSaveAttachments event)
            // or 'Save Mail Item' (SaveAs, eventSaveAs events)
            // so ignore PW save event here
        }

        /// <summary>
        /// Leaves cancelDefault false so Outlook's own handling continues.
        /// </summary>
        protected override void OnDocumentProperties(Microsoft.Office.Core.IRibbonControl control, ref bool cancelDefault)
        {
            using (ScopesLogger logger = new ScopesLogger()) {
            // it seems like Outlook does not provide a way to access dialog's Properties from Ribbon
            cancelDefault = false;
			}
        }

		// shows a Save Message Text ... dialog and saves item content
		// (main windows or email or a contact)
        private bool DoSaveItem(OutlookItemWrapper itemWrapper)
        {
               // Saves one Outlook item as a new integrator document. The steps are: create the
               // document, name it after the item's subject, let the user pick a format and
               // location, write the item, then save and check it in. It returns true only on that
               // full path.
               using(ScopesLogger logger = new ScopesLogger()) {
               // A null wrapper, or a cancelled or pathless dialog below, returns false.
               // OnPWSaveItemFromExplorer then leaves Outlook's default Save As in place.
               if (null == itemWrapper) return false;
            // A null subject becomes "", and characters illegal in file names become '_'. For
            // example, "RE: Q1/Q2?" turns into "RE_ Q1_Q2_".
            string normalizedSubject = NormalizeSubject(itemWrapper.subject == null ? "" : itemWrapper.subject );
            
			// Create new document
			string strDocId = m_integrator.NewDocument(ODM_SILENT, null, normalizedSubject);
			// An empty id means silent creation did not produce a document. It is retried with
			// flag 0, and a second empty id aborts with false.
			if (strDocId.Length == 0)
			{
                strDocId = m_integrator.NewDocument(0, null, normalizedSubject);
                if (strDocId.Length == 0) return false;
            }

			// set the Subject of doc to be the esubject
			m_integrator.SetDocumentInfo(strDocId, OdmaDocumentInfoTypes.ODM_PW_DOCNAME, normalizedSubject);
            // set the new item's dialog title
			m_integrator.SetDocumentInfo(strDocId, OdmaDocumentInfoTypes.ODM_PW_SAVEAS_TITLE,
				m_resManager.GetLocalizedString("Save Message Text dialog title"));

			// The three arrays are parallel and share indexes. The dialog shows extensions[i] and
			// descriptions[i], and the chosen index later selects saveFormats[i].
			string[] extensions = itemWrapper.saveExtensions;
			string[] descriptions = itemWrapper.saveDescriptions;
			// The default index is per item type. For a mail item it is 3, which in
			// OUTLOOK_DEFAULT_SAVE_FORMATS is olMSGUnicode.
			uint formatType = itemWrapper.saveFormatDefault;
			bool dialogAccepted = false;
			// Seeded with the document id. SaveDocumentAsDlg2 overwrites it with the path to write
			// the item to.
			string docPath = strDocId;
			// formatType comes back as the index of the format the user picked. The extension and
			// description arrays are passed by ref as well.
			m_integrator.SaveDocumentAsDlg2(normalizedSubject, ref formatType, ref extensions, ref descriptions, ref docPath, out dialogAccepted);
			// A declined dialog returns false before anything is written.
			if (!dialogAccepted) return dialogAccepted;
			if (docPath == null) return dialogAccepted;

			// The chosen index maps to an OlSaveAsType value. Picking index 5 for an appointment
			// gives olICal.
			Object oSaveAsType = itemWrapper.saveFormats[formatType];
            // warning on saving mail messages containing not supported mail attchments
            if (itemWrapper.GetAttachments() != null && itemWrapper.GetAttachments().Count > 0)
                if (itemWrapper.saveFormats[formatType] == Convert.ToInt32(OlSaveAsType.olICal) ||
                    itemWrapper.saveFormats[formatType] == Convert.ToInt32(OlSaveAsType.olVCal))
                    MessageBox.Show(m_resManager.GetLocalizedString("Item Contains Not Supported Attachment"),
                        m_resManager.GetLocalizedString("PW MessageBox Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);

            // Tries the chosen format first. A false result is turned into an exception so that
            // both failure kinds reach the same plain-text fallback.
            try {
			// OutlookItemWrapper.SaveAs catches Outlook exceptions itself and returns false. This
			// throw is therefore the usual way into the catch block.
			if (!itemWrapper.SaveAs(docPath, oSaveAsType))
                throw new InvalidOperationException("Item could not be saved in the chosen format");
            } catch (System.Exception)
            {
                // Save As in the chosen format is not supported - fall back on plain text save
                oSaveAsType = OlSaveAsType.olTXT;
                // Retries with olTXT, which every item type's format list offers at index 0.
                itemWrapper.SaveAs(docPath, oSaveAsType);
            }
			// The integrator is told the file is written before the feature is recorded and the
			// document is checked in. Checking in before SaveDocument would store the document
			// without the written content.
			m_integrator.SaveDocument(docPath);
			RecordFeature("export", docPath);
			// Closes and checks the document in, completing the save; the method then returns
			// true.
			m_integrator.CloseAndCheckInDocument(docPath);
            logger.ContextInfo("Document saved: " + docPath);
            return true;
             }
        }

        // handle illegal characters in mail subject
        private string NormalizeSubject(string subject)
        {
            // Replaces each of \ / : * ? < > | and the double quote with '_'. The length is
            // unchanged, and a string with none of them is returned as is. A null subject would
            // throw here, which is why DoSaveItem substitutes "".
            using (ScopesLogger logger = new ScopesLogger()) {
            string normalizedSubject = subject.Replace('\\','_').Replace('/','_').Replace(':','_').Replace('*','_').Replace('?','_').Replace('<','_').Replace('>','_').Replace('|','_').Replace('"','_');
            return normalizedSubject;
            }
        }

        // save attachments from the Outlook 2007 using DLL's dialog
        private void DoSaveAttachments(Microsoft.Office.Interop.Outlook.Attachments attachments)
        {
               // Lists all attachments in a selection dialog, preselecting every one. Each
               // selected attachment becomes a new integrator document. After the first save,
               // later ones reuse the same vault.
               using(ScopesLogger logger = new ScopesLogger()) {
               // A null collection returns before the dialog is created.
               if (null == attachments) return;

            SaveAsMailItems attachDlg = new SaveAsMailItems();
            // Add each mail attachment item to the listbox 
            uint index = 0;
            foreach (Microsoft.Office.Interop.Outlook.Attachment attachment in attachments)
            {
                // Assigning DisplayName changes the attachment on the Outlook item itself, not
                // just the label shown in the dialog.
                if (String.IsNullOrEmpty(attachment.DisplayName))
                    attachment.DisplayName = String.Format(m_resManager.GetLocalizedString("Untitled Attachment"), ++index);
                // AttachmentItem.ToString supplies the listbox text, and each item holds a COM
                // reference that is released in the loop at the end.
                attachDlg.lbxAttachments.Items.Add(new AttachmentItem(attachment));
            }
            int i;
            // Preselects every entry so that accepting the dialog without changes saves all
            // attachments.
            for (i = 0; i < attachDlg.lbxAttachments.Items.Count; ++i) attachDlg.lbxAttachments.SetSelected(i, true);
               if (DialogResult.OK == attachDlg.ShowDialog())
               {
                   // Empty until a vault is found. It is then reused for every later attachment in
                   // this batch, and also for the silent-save choice below.
                   string vaultID = "";
                   RecordFeature("export attachment", "");
                foreach (AttachmentItem item in attachDlg.lbxAttachments.SelectedItems)
                {
                   string saveAsPath = "";
                    string strDocId = "";
                    // NewDocument is tried silently first. An exception from it falls back to flag
                    // 0, unlike DoSaveItem, which tests for an empty id instead.
                    try {
                        strDocId = m_integrator.NewDocument(ODM_SILENT, "", item.Attachment.FileName);
                    } catch (System.Exception) {
                        strDocId = m_integrator.NewDocument(0, "", item.Attachment.FileName);
                    }
                    // set the document name to the attachment's display name
                    m_integrator.SetDocumentInfo(strDocId, OdmaDocumentInfoTypes.ODM_PW_DOCNAME, item.Attachment.DisplayName);
                    // set the Title
                    m_integrator.SetDocumentInfo(strDocId, OdmaDocumentInfoTypes.ODM_PW_SAVEAS_TITLE,
					    m_resManager.GetLocalizedString("Save Message Attachment dialog title"));

                    // The vault lookup is done only while no vault is known yet, so at most until
                    // the first vault is found.
                    if (0 == vaultID.Length) {
                        // if multiple attachment documents selected, open dialog for the first on, and re-use the vault for all others
                        try {
                            // detect attachment of attachment case
                            string lastSavedDocId = "ODM_PW_LAST_SAVED_DOCID=";
                            m_integrator.GetDocumentInfo(strDocId, OdmaDocumentInfoTypes.ODM_PW_ATTRIBVALUES, ref lastSavedDocId);
                            // A non-empty answer that differs from the query string is taken as a
                            // document id, and that document's vault is read into vaultID.
                            if (lastSavedDocId.Length != 0 && !lastSavedDocId.Equals("ODM_PW_LAST_SAVED_DOCID=")) {
                                m_integrator.GetDocumentInfo(lastSavedDocId, OdmaDocumentInfoTypes.ODM_PW_VAULT, ref vaultID);
                            }
                        } catch (System.Exception) {

                        }
                    }
                    // Once a vault is known, the new document is pointed at it before saving.
                    if (0 != vaultID.Length)
                        m_integrator.SetDocumentInfo(strDocId, OdmaDocumentInfoTypes.ODM_PW_VAULT, vaultID);

                    // if CheckoutChecked, push custom command line to check out the saved doc
                    bool ccChecked = (attachDlg.chkDefaultNames.Checked && vaultID.Length > 0);
                    // Adds a create-checked-out attribute when the silent path is taken.
                    if (ccChecked) 
                        m_integrator.SetDocumentInfo(strDocId, OdmaDocumentInfoTypes.ODM_PW_ATTRIBVALUES, "ODM_PW_CREATE_CHECKEDOUT=ON");

                    // if DefaultNames, push in custom command line to turn comments off
                    if (attachDlg.chkDefaultNames.Checked)
                        m_integrator.SetDocumentInfo(strDocId, OdmaDocumentInfoTypes.ODM_PW_ATTRIBVALUES, "ODM_PW_USE_COMMENTS=OFF");

                    // Holds the low 16 bits of the COM error code, or 0 if OdmaSaveAs succeeded.
                    int iFaildSaveToPW = 0;
                    
                    try
                    {
                        // Second argument 1 when ccChecked, otherwise 0. The return value is the
                        // saved document's path, or empty.
                        saveAsPath = m_integrator.OdmaSaveAs(strDocId, ccChecked ? 1 : 0);
                    }
                    catch (COMException exception)
                    {
                        // Masking keeps only the low 16 bits. A code whose low word is 2 yields 2,
                        // which matches ODM_E_CANCEL.
                        iFaildSaveToPW = exception.ErrorCode & 0xFFFF;
                        // With ccChecked the error is not logged here, because the dialog retry
                        // below gets a chance first.
                        if (!ccChecked) {
                            if (ODM_E_APPSELECT != iFaildSaveToPW && ODM_E_CANCEL != iFaildSaveToPW) {
                                ScopesLogger.WriteError("OutlookExplorerWrapper.DoSaveAttachments, save " + item.Attachment.FileName +
                                    (ccChecked ? " silently" : " using dialog") + " with error: " + iFaildSaveToPW.ToString());
                            }
                        }
                    }
                    // If the flag-1 save failed, the save is retried once with flag 0. The error
                    // code is reset first so that a successful retry clears it.
                    if (0 != iFaildSaveToPW && ccChecked)
                    {
                        iFaildSaveToPW = 0;
                        try
                        {
                            saveAsPath = m_integrator.OdmaSaveAs(strDocId, 0);
                        }
                        catch (COMException exception)
                        {
                            iFaildSaveToPW = exception.ErrorCode & 0xFFFF;
                            if (ODM_E_APPSELECT != iFaildSaveToPW && ODM_E_CANCEL != iFaildSaveToPW) {
                                ScopesLogger.WriteError("OutlookExplorerWrapper.DoSaveAttachments, save " + item.Attachment.FileName +
                                    " using dialog with error: " + iFaildSaveToPW.ToString());
                                }
                        }
                    }
                    // call break is the user chose to cancel saving
                    if (ODM_E_APPSELECT == iFaildSaveToPW || ODM_E_CANCEL == iFaildSaveToPW)
                    {
                        ScopesLogger.WriteInfo("OutlookExplorerWrapper.DoSaveAttachments, user cancelled saving on " + item.Attachment.FileName);
                          break;
                    }
                    // No path and no cancel code means the save failed. The user is warned with
                    // the file name, and processing moves on to the next attachment.
                    if (String.IsNullOrEmpty(saveAsPath)) {
                        MessageBox.Show(String.Format(m_resManager.GetLocalizedString("CannotExportAttachmentWarn"),
                            item.Attachment.FileName), m_resManager.GetLocalizedString("PW MessageBox Title"), MessageBoxButtons.OK,
                            MessageBoxIcon.Warning);
                        continue;
                    }
                    string tempPath = "";
                    bool readOnly = false;  // Open checked out to ourself
                    // readOnly false opens the document checked out. tempPath receives the local
                    // file to write the attachment into.
                    m_integrator.OpenDocument(saveAsPath, out tempPath, ref readOnly);
                    // An empty temp path skips this attachment without a message.
                    if (0 == tempPath.Length)
                    {
                        continue;
                    }
                    // Writes the attachment bytes to the opened document's local file before it is
                    // saved and checked in.
                    item.Attachment.SaveAsFile(tempPath);
                    m_integrator.SaveDocument(tempPath);
                    logger.ContextInfo("Attachment document saved: " + tempPath); 
                    // Check to see if it was default, and if so, was it a sub-folder?  
                    // Subsequent attachments may have the same vault so we can auto-point them there
                    m_integrator.GetDocumentInfo(saveAsPath, OdmaDocumentInfoTypes.ODM_PW_VAULT, ref vaultID);
                    // Checks the document back in with an empty comment, completing this
                    // attachment.
                    m_integrator.SilentCheckin(tempPath, "");
                }
            }
            // Runs whether or not the dialog was accepted or a cancel ended the loop, releasing
            // every listed attachment's COM reference.
            foreach (AttachmentItem item in attachDlg.lbxAttachments.Items)
                item.Dispose();
        }
        }

        // inserts document satchel file 
        private void DoInsertAttachment(Microsoft.Office.Interop.Outlook.Attachments attachments)
        {
               // Lets the user pick one integrator document and adds it to the item as an
               // attachment. It does nothing when attachments is null or the dialog returns no
               // file name.
               using(ScopesLogger logger = new ScopesLogger()) {
               if (null == attachments) return;
            string filename = "";
			bool bReadOnly = false;
			string strTitle = m_resManager.GetLocalizedString("Insert File dialog title");
			// ODMA_OPENDLG_NOOPENFROMDISK is passed as the dialog flag. filename comes back by ref
			// and stays empty if nothing is chosen.
			m_integrator.InsertFileDlgEx(ref filename, ref bReadOnly, strTitle, EventsProcessor.ODMA_OPENDLG_NOOPENFROMDISK);
			if (null != filename && 0 != filename.Length) 
			{
				RecordFeature("insert", filename);
				// Attachments.Add receives the file path with Type.Missing for its optional
				// arguments, so Outlook's defaults apply.
				attachments.Add(filename, vtMissing, vtMissing, vtMissing);
                logger.ContextInfo("Document inserted: " + filename);
                    }
                }
            }

        // attachment item to display in Save Attachments dialog's listbox
        private class AttachmentItem : IDisposable
        {
            /// <summary>
            /// Stores the COM attachment without copying it. Dispose later releases it.
            /// </summary>
            public AttachmentItem(Microsoft.Office.Interop.Outlook.Attachment attachment)
            {
                m_attachment = attachment;
            }

            public Microsoft.Office.Interop.Outlook.Attachment Attachment
            {
                get { return m_attachment; }
            }

            /// <summary>
            /// The listbox shows this text. Before Dispose it is the attachment's DisplayName;
            /// afterwards the default type name.
            /// </summary>
            public override string ToString()
            {
                if (null == m_attachment) return base.ToString();
                return m_attachment.DisplayName;
            }

            /// <summary>
            /// Releases the COM reference once and nulls the field, so a second call does nothing.
            /// </summary>
            public void Dispose()
            {
                if (null != m_attachment)
                {
                    // After this the attachment must not be used. Attachment returns null once
                    // Dispose has run.
                    Marshal.ReleaseComObject(m_attachment);
                    m_attachment = null;
                }
            }

            private Microsoft.Office.Interop.Outlook.Attachment m_attachment = null;
        }

        // this helper class provides unified interface to whatever MailItem we are dealing with
        // (new mail, forwarded mail, replied mail, contact etc)
        protected class OutlookItemWrapper
		{
			// helper property returns the attachment object if the item can have attachments
            public Microsoft.Office.Interop.Outlook.Attachments GetAttachments()
            {
                // Returns the Attachments collection of the first non-null typed field, in this
                // fixed order, or null. noteItem is not checked, so note items yield null.
                using (ScopesLogger logger = new ScopesLogger())
                {
                    if (null != mailItem) return mailItem.Attachments;
                    else if (null != appointmentItem) return appointmentItem.Attachments;
                    else if (null != contactItem) return contactItem.Attachments;
                    else if (null != distListItem) return distListItem.Attachments;
                    else if (null != documentItem) return documentItem.Attachments;
                    else if (null != journalItem) return journalItem.Attachments;
                    else if (null != meetingItem) return meetingItem.Attachments;
                    else if (null != postItem) return postItem.Attachments;
                    else if (null != remoteItem) return remoteItem.Attachments;
                    else if (null != reportItem) return reportItem.Attachments;
                    else if (null != sharingItem) return sharingItem.Attachments;
                    else if (null != storageItem) return storageItem.Attachments;
                    else if (null != taskItem) return taskItem.Attachments;
                    else if (null != taskRequestItem) return taskRequestItem.Attachments;
                    else if (null != taskRequestAcceptItem) return taskRequestAcceptItem.Attachments;
                    else if (null != taskRequestDeclineItem) return taskRequestDeclineItem.Attachments;
                    else if (null != taskRequestUpdateItem) return taskRequestUpdateItem.Attachments;
                
                    else return null;
                }
            }

			// helper property returns true if the item may have attachments (attachments supported by object)
			public bool canHaveAttachments
            {
                get
                {
						// True for the listed item types. It is used by PWButtonEnabled to disable
						// the attachment buttons, and differs from GetAttachments in which types
						// it lists.
						if (null != mailItem || null != appointmentItem || null != contactItem ||
						null != documentItem || null != journalItem || null != meetingItem || null != postItem || null != remoteItem ||
						null != reportItem || null != sharingItem || null != storageItem ||
						null != taskItem || null != taskRequestItem || null != taskRequestAcceptItem || null != taskRequestDeclineItem ||
						null != taskRequestUpdateItem) 
                            {
                                return true;
                            }
							// doesn't support attachments
                            else return false;
                }
            }

            // helper method saves the item
            public bool SaveAs(string path, Object type)
            {
                using (ScopesLogger logger = new ScopesLogger())
                {
						// A null path returns false, so no save is attempted.
						if (null == path) return false;

                // workaround of the "Cannot save the mail item as an Outlook item but you can save it
				// as a TXT or RTF file" exception occurs when using DDE receiving file for attachment
                // see also resolution to RIP 20779
						if (null == type) type = vtMissing;

                        try
                        {
						// Each non-null typed field is saved in turn with the same path and type.
						if (null != mailItem)
							mailItem.SaveAs(path, type);
						if (null != appointmentItem)
							appointmentItem.SaveAs(path, type);
						if (null != contactItem)
							contactItem.SaveAs(path, type);
						if (null != distListItem)
							distListItem.SaveAs(path, type);
						if (null != documentItem)
							documentItem.SaveAs(path, type);
						if (null != journalItem)
							journalItem.SaveAs(path, type);
						if (null != meetingItem)
							meetingItem.SaveAs(path, type);
						if (null != postItem)
							postItem.SaveAs(path, type);
						if (null != remoteItem)
							remoteItem.SaveAs(path, type);
						if (null != reportItem)
							reportItem.SaveAs(path, type);
						if (null != sharingItem)
							sharingItem.SaveAs(path, type);
						// Storage items are refused with false. If mailItem through sharingItem is
						// also non-null, their saves have already run.
						if (null != storageItem)
							return false;
						if (null != taskItem)
							taskItem.SaveAs(path, type);
						if (null != taskRequestItem)
							taskRequestItem.SaveAs(path, type);
						if (null != taskRequestAcceptItem)
							taskRequestAcceptItem.SaveAs(path, type);
						if (null != taskRequestDeclineItem)
							taskRequestDeclineItem.SaveAs(path, type);
						if (null != taskRequestUpdateItem)
							taskRequestUpdateItem.SaveAs(path, type);
						if (null != noteItem)
							noteItem.SaveAs(path, type);
                    }
                    catch (System.Exception ex)
                    {
                        // Any exception from an Outlook SaveAs is logged as a warning and reported
                        // as false, which DoSaveItem turns into its plain-text fallback.
                        ScopesLogger.WriteWarnException(ex, "OutlookItemWrapper.SaveAs, Exception on item.SaveAs");
                        return false;
                    }
                        // Reached when no exception occurred and no storage item was set,
                        // including when every field is null.
                        return true;
                    }
            }

			// helper property returns true if item may be saved as a document
			public bool canSaveItem
            {
                get
                {
                    // Document, remote, storage and task-request items are excluded.
                    // OnPWSaveMailItem and OnPWSaveItemFromExplorer check this before calling
                    // DoSaveItem.
                    if (null != mailItem || null != appointmentItem || null != contactItem || null != distListItem ||
                        null != postItem || null != journalItem || null != meetingItem || null != taskItem ||
                                null != reportItem || null != sharingItem || null != noteItem)
                            {
                                return true;
                            }
							// doesn't support DocumentItem
                            else return false;
                }
            }

			// helper property returns the subject
			public string subject
            {
                get
                {
				    // Takes the subject from the first non-null field in this order. storageItem
				    // is not consulted, and "" is returned when nothing matches.
				    if (null != mailItem) return mailItem.Subject;
				    else if (null != appointmentItem) return appointmentItem.Subject;
				    else if (null != contactItem) return contactItem.Subject;
				    else if (null != distListItem) return distListItem.Subject;
				    else if (null != documentItem) return documentItem.Subject;
				    else if (null != journalItem) return journalItem.Subject;
				    else if (null != meetingItem) return meetingItem.Subject;
				    else if (null != postItem) return postItem.Subject;
				    else if (null != remoteItem) return remoteItem.Subject;
				    else if (null != reportItem) return reportItem.Subject;
				    else if (null != sharingItem) return sharingItem.Subject;
				    else if (null != taskItem) return taskItem.Subject;
				    else if (null != taskRequestItem) return taskRequestItem.Subject;
				    else if (null != taskRequestAcceptItem) return taskRequestAcceptItem.Subject;
				    else if (null != taskRequestDeclineItem) return taskRequestDeclineItem.Subject;
				    else if (null != taskRequestUpdateItem) return taskRequestUpdateItem.Subject;
				    else if (null != noteItem) return noteItem.Subject;
				
                    return "";
                }
            }

			// helper property returns the array of the item's supported extensions
			public string[] saveExtensions
            {
                get
                {
					// Chooses one of five parallel table sets by item type. Mail and post items
					// share the default set; journal, meeting, task, sharing, report and note
					// items share the journal set. Any other type gets null.
					if (null != mailItem || null != postItem) return OUTLOOK_DEFAULT_SAVE_EXTENSIONS;
					else if (null != appointmentItem) return OUTLOOK_APPOINTMENT_SAVE_EXTENSIONS;
					else if (null != contactItem) return OUTLOOK_CONTACT_SAVE_EXTENSIONS;
					else if (null != journalItem || null != meetingItem || null != taskItem ||
						null != sharingItem || null != reportItem || null != noteItem) return OUTLOOK_JOURNAL_SAVE_EXTENSIONS;
					else if (null != distListItem) return OUTLOOK_DISTLIST_SAVE_EXTENSIONS;
					else return null;
				}
			}

            // helper property returns the array of the item's supported descriptions
			public string[] saveDescriptions
            {
                get
                {
					// Uses the same branch order as saveExtensions, so the descriptions stay
					// aligned with the extensions the dialog shows.
					if (null != mailItem || null != postItem) return OUTLOOK_DEFAULT_SAVE_DESCRIPTIONS;
					else if (null != appointmentItem) return OUTLOOK_APPOINTMENT_SAVE_DESCRIPTIONS;
					else if (null != contactItem) return OUTLOOK_CONTACT_SAVE_DESCRIPTIONS;
					else if (null != journalItem || null != meetingItem || null != taskItem ||
						null != sharingItem || null != reportItem || null != noteItem) return OUTLOOK_JOURNAL_SAVE_DESCRIPTIONS;
					else if (null != distListItem) return OUTLOOK_DISTLIST_SAVE_DESCRIPTIONS;
					else return null;
				}
			}

            // helper property returns the array of the item's supported save types
			public int[] saveFormats
            {
                get
                {
					// Uses the same branch order again. DoSaveItem indexes this array with the
					// index returned by the dialog.
					if (null != mailItem || null != postItem) return OUTLOOK_DEFAULT_SAVE_FORMATS;
					else if (null != appointmentItem) return OUTLOOK_APPOINTMENT_SAVE_FORMATS;
					else if (null != contactItem) return OUTLOOK_CONTACT_SAVE_FORMATS;
					else if (null != journalItem || null != meetingItem || null != taskItem ||
						null != sharingItem || null != reportItem || null != noteItem) return OUTLOOK_JOURNAL_SAVE_FORMATS;
					else if (null != distListItem) return OUTLOOK_DISTLIST_SAVE_FORMATS;
					else return null;
				}
			}

            // helper property returns the item's default save type
			public uint saveFormatDefault
            {
                get
                {
					// The zero-based default index into the matching saveFormats array. It is 0
					// (plain text) when no branch matches.
					if (null != mailItem || null != postItem) return OUTLOOK_DEFAULT_DEFAULT_FORMAT;
					else if (null != appointmentItem) return OUTLOOK_APPOINTMENT_DEFAULT_FORMAT;
					else if (null != contactItem) return OUTLOOK_CONTACT_DEFAULT_FORMAT;
					else if (null != journalItem || null != meetingItem || null != taskItem ||
						null != sharingItem || null != reportItem || null != noteItem) return  OUTLOOK_JOURNAL_DEFAULT_FORMAT;
					else if (null != distListItem) return OUTLOOK_DISTLIST_DEFAULT_FORMAT;
					else return 0;
				}
			}
            
			/// <summary>
			/// Wraps the explorer's selection only when exactly one item is selected. Otherwise
			/// every typed field stays null, and the wrapper reports no attachments, no subject and
			/// canSaveItem false.
			/// </summary>
			public OutlookItemWrapper(Microsoft.Office.Interop.Outlook.Explorer explorer)
            {
                   using(ScopesLogger logger = new ScopesLogger()) {
					if (null == explorer ||
                        null == explorer.Selection ||
                        1 != explorer.Selection.Count)
                        return;

                    // Outlook selections are 1-based, so index 1 is the single selected item.
                    ReinitOutlookItems(explorer.Selection[1]);
                }
                }

			/// <summary>
			/// Wraps the inspector's CurrentItem. A null inspector or item leaves all typed fields
			/// null.
			/// </summary>
			public OutlookItemWrapper(Microsoft.Office.Interop.Outlook.Inspector inspector)
            {
                   using(ScopesLogger logger = new ScopesLogger()) {
					if (null == inspector ||
                       null == inspector.CurrentItem)
                        return;

                    ReinitOutlookItems(inspector.CurrentItem);
                }
                }

						// dependent on type of Outlook item we are wrapping - reassign the Outlook object to the approriatetype
            private void ReinitOutlookItems(Object item)
            {
				// Each 'as' cast yields null for a type the item does not implement. The getters
				// then act on the first non-null field in their own order.
				mailItem = item as Microsoft.Office.Interop.Outlook.MailItem;
				appointmentItem = item as Microsoft.Office.Interop.Outlook.AppointmentItem;
				contactItem = item as Microsoft.Office.Interop.Outlook.ContactItem;
				distListItem = item as Microsoft.Office.Interop.Outlook.DistListItem;
				documentItem = item as Microsoft.Office.Interop.Outlook.DocumentItem;
				journalItem = item as Microsoft.Office.Interop.Outlook.JournalItem;
			    meetingItem = item as Microsoft.Office.Interop.Outlook.MeetingItem;
			    postItem = item as Microsoft.Office.Interop.Outlook.PostItem;
			    remoteItem = item as Microsoft.Office.Interop.Outlook.RemoteItem;
			    reportItem = item as Microsoft.Office.Interop.Outlook.ReportItem;
			    sharingItem = item as Microsoft.Office.Interop.Outlook.SharingItem;
			    storageItem = item as Microsoft.Office.Interop.Outlook.StorageItem;
			    taskItem = item as Microsoft.Office.Interop.Outlook.TaskItem;
			    taskRequestItem = item as Microsoft.Office.Interop.Outlook.TaskRequestItem;
			    taskRequestAcceptItem = item as Microsoft.Office.Interop.Outlook.TaskRequestAcceptItem;
			    taskRequestDeclineItem = item as Microsoft.Office.Interop.Outlook.TaskRequestDeclineItem;
			    taskRequestUpdateItem = item as Microsoft.Office.Interop.Outlook.TaskRequestUpdateItem;
			    noteItem = item as Microsoft.Office.Interop.Outlook.NoteItem;
            }

			private Microsoft.Office.Interop.Outlook.MailItem mailItem = null;
			private Microsoft.Office.Interop.Outlook.AppointmentItem appointmentItem = null;
			private Microsoft.Office.Interop.Outlook.ContactItem contactItem = null;
			private Microsoft.Office.Interop.Outlook.DistListItem distListItem = null;
			private Microsoft.Office.Interop.Outlook.DocumentItem documentItem = null;
			private Microsoft.Office.Interop.Outlook.JournalItem journalItem = null;
			private Microsoft.Office.Interop.Outlook.MeetingItem meetingItem = null;
			private Microsoft.Office.Interop.Outlook.PostItem postItem = null;
			private Microsoft.Office.Interop.Outlook.RemoteItem remoteItem = null;
			private Microsoft.Office.Interop.Outlook.ReportItem reportItem = null;
			private Microsoft.Office.Interop.Outlook.SharingItem sharingItem = null;
			private Microsoft.Office.Interop.Outlook.StorageItem storageItem = null;
			private Microsoft.Office.Interop.Outlook.TaskItem taskItem = null;
			private Microsoft.Office.Interop.Outlook.TaskRequestItem taskRequestItem = null;
			private Microsoft.Office.Interop.Outlook.TaskRequestAcceptItem taskRequestAcceptItem = null;
			private Microsoft.Office.Interop.Outlook.TaskRequestDeclineItem taskRequestDeclineItem = null;
			private Microsoft.Office.Interop.Outlook.TaskRequestUpdateItem taskRequestUpdateItem = null;
			private Microsoft.Office.Interop.Outlook.NoteItem noteItem = null;

            /// <summary>
            /// Parallel to OUTLOOK_DEFAULT_SAVE_DESCRIPTIONS and OUTLOOK_DEFAULT_SAVE_FORMATS:
            /// index 0 is text, 1 template, 2 and 3 the two .msg formats, 4 MHT.
            /// </summary>
            private static readonly string[] OUTLOOK_DEFAULT_SAVE_EXTENSIONS =
                                { ".txt", ".oft", ".msg", ".msg", ".mht" };
            private static readonly string[] OUTLOOK_DEFAULT_SAVE_DESCRIPTIONS =
                                { "Text Only (*.txt)", "Outlook Template (*.oft)", "Outlook Message Format (*.msg)", "Outlook Message Format - Unicode (*.msg)", "MHT files (*.mht)" };
            // OlSaveAsType
            private static readonly int[] OUTLOOK_DEFAULT_SAVE_FORMATS =
                                { Convert.ToInt32(OlSaveAsType.olTXT), Convert.ToInt32(OlSaveAsType.olTemplate),
                                Convert.ToInt32(OlSaveAsType.olMSG), Convert.ToInt32(OlSaveAsType.olMSGUnicode), Convert.ToInt32(OlSaveAsType.olMHTML) };
            /// <summary>
            /// Index 3 selects olMSGUnicode in the default format table.
            /// </summary>
            private static readonly uint OUTLOOK_DEFAULT_DEFAULT_FORMAT = 3;

            /// <summary>
            /// Index 5 of the appointment formats is olICal. DoSaveItem warns about attachments
            /// when that format is chosen.
            /// </summary>
            private static readonly uint OUTLOOK_APPOINTMENT_DEFAULT_FORMAT = 5;
            /// <summary>
            /// Seven entries, matching the seven appointment descriptions and formats.
            /// </summary>
            private static readonly string[] OUTLOOK_APPOINTMENT_SAVE_EXTENSIONS =
                                { ".txt", ".rtf", ".oft", ".msg", ".msg", ".ics", ".vcs" };
            private static readonly string[] OUTLOOK_APPOINTMENT_SAVE_DESCRIPTIONS =
                                { "Text Only (*.txt)", "Rich Text Format (*.rtf)", "Outlook Template (*.oft)",
                                "Outlook Message Format (*.msg)", "Outlook Message Format - Unicode (*.msg)", "iCalendar Format (*.ics)", "vCalendar Format (*.vcs)" };
		    // OlSaveAsType
            private static readonly int[] OUTLOOK_APPOINTMENT_SAVE_FORMATS =
                                { Convert.ToInt32(OlSaveAsType.olTXT), Convert.ToInt32(OlSaveAsType.olRTF), Convert.ToInt32(OlSaveAsType.olTemplate),
                                Convert.ToInt32(OlSaveAsType.olMSG), Convert.ToInt32(OlSaveAsType.olMSGUnicode), Convert.ToInt32(OlSaveAsType.olICal), Convert.ToInt32(OlSaveAsType.olVCal) };

            /// <summary>
            /// Six entries. The last, .vcf, pairs with olVCard in the contact format table.
            /// </summary>
            private static readonly string[] OUTLOOK_CONTACT_SAVE_EXTENSIONS =
                                { ".txt", ".rtf", ".oft", ".msg", ".msg", ".vcf" };
            private static readonly string[] OUTLOOK_CONTACT_SAVE_DESCRIPTIONS =
                                { "Text Only (*.txt)", "Rich Text Format (*.rtf)", "Outlook Template (*.oft)",
                                "Outlook Message Format (*.msg)", "Outlook Message Format - Unicode (*.msg)", "vCard Files (*.vcf)" };
		    // OlSaveAsType
            private static readonly int[] OUTLOOK_CONTACT_SAVE_FORMATS =
                        { Convert.ToInt32(OlSaveAsType.olTXT), Convert.ToInt32(OlSaveAsType.olRTF), Convert.ToInt32(OlSaveAsType.olTemplate),
                        Convert.ToInt32(OlSaveAsType.olMSG), Convert.ToInt32(OlSaveAsType.olMSGUnicode), Convert.ToInt32(OlSaveAsType.olVCard) };
            /// <summary>
            /// Index 5 selects olVCard, the last contact format.
            /// </summary>
            private static readonly uint OUTLOOK_CONTACT_DEFAULT_FORMAT = 5;

            /// <summary>
            /// Five entries shared by the journal, meeting, task, sharing, report and note item
            /// types.
            /// </summary>
            private static readonly string[] OUTLOOK_JOURNAL_SAVE_EXTENSIONS =
                                { ".txt", ".rtf", ".oft", ".msg", ".msg" };
            private static readonly string[] OUTLOOK_JOURNAL_SAVE_DESCRIPTIONS =
                                { "Text Only (*.txt)", "Rich Text Format (*.rtf)", "Outlook Template (*.oft)",
                                "Outlook Message Format (*.msg)", "Outlook Message Format - Unicode (*.msg)" };
		    // OlSaveAsType
            private static readonly int[] OUTLOOK_JOURNAL_SAVE_FORMATS =
                        { Convert.ToInt32(OlSaveAsType.olTXT), Convert.ToInt32(OlSaveAsType.olRTF), Convert.ToInt32(OlSaveAsType.olTemplate),
                        Convert.ToInt32(OlSaveAsType.olMSG), Convert.ToInt32(OlSaveAsType.olMSGUnicode) };
            /// <summary>
            /// Index 4 selects olMSGUnicode among the five journal formats.
            /// </summary>
            private static readonly uint OUTLOOK_JOURNAL_DEFAULT_FORMAT = 4;

            private static readonly string[] OUTLOOK_DISTLIST_SAVE_EXTENSIONS =
                                { ".txt", ".rtf", ".oft", ".msg", ".msg" };
            private static readonly string[] OUTLOOK_DISTLIST_SAVE_DESCRIPTIONS =
                        { "Text Only (*.txt)", "Rich Text Format (*.rtf)", "Outlook Template (*.oft)",
                        "Outlook Message Format (*.msg)", "Outlook Message Format - Unicode (*.msg)" };
		    // OlSaveAsType
            private static readonly int[] OUTLOOK_DISTLIST_SAVE_FORMATS =
                                { Convert.ToInt32(OlSaveAsType.olTXT), Convert.ToInt32(OlSaveAsType.olRTF), Convert.ToInt32(OlSaveAsType.olTemplate),
                                Convert.ToInt32(OlSaveAsType.olMSG), Convert.ToInt32(OlSaveAsType.olMSGUnicode) };
            /// <summary>
            /// Index 4 selects olMSGUnicode among the five distribution-list formats.
            /// </summary>
            private static readonly uint OUTLOOK_DISTLIST_DEFAULT_FORMAT = 4;

            /// <summary>
            /// Missing.Value, substituted for a null save type in SaveAs.
            /// </summary>
            private object vtMissing = System.Reflection.Missing.Value;
        }

        // creates PW tab if all Ribbon controls' ID correspond to Microsoft Outlook 2007 custom ribbon
        // if not returns empty string and PW custom tab is not displayed
        public override String CustomRibbonUI(String ribbonID)
        {
           
            // Picks ribbon XML by ribbon ID and by Outlook's major version. Compose-style ribbons
            // and read-style ribbons get different resources, and any other ID returns "" so no
            // custom tab is shown.
            using (ScopesLogger logger = new ScopesLogger())
        {
                String ribbonXML = "";
                
                // Compose, edit and item-form ribbons share the Mail_Compose XML resources.
                if (ribbonID == "Microsoft.Outlook.Mail.Compose" ||
                ribbonID == "Microsoft.Outlook.Task" ||
                ribbonID == "Microsoft.Outlook.Appointment" ||
                ribbonID == "Microsoft.Outlook.Contact" ||
                ribbonID == "Microsoft.Outlook.Post.Compose" ||
                ribbonID == "Microsoft.Outlook.MeetingRequest.Send" ||
                ribbonID == "Microsoft.Outlook.DistributionList" ||
                ribbonID == "Microsoft.Outlook.Response.Compose" ||
                ribbonID == "Microsoft.Outlook.Journal" ||
                ribbonID == "Microsoft.Outlook.Sharing.Compose")
            {
                // Major version 15 or 16 picks a version-suffixed resource. Any other version,
                // including the 12.0 that InitializeApplication accepts, uses the unsuffixed one.
                if (m_application.Version.StartsWith("15.0"))
                    ribbonXML = m_resManager.GetParsedString("Microsoft_Outlook_Mail_Compose_15");
                else if (m_application.Version.StartsWith("16.0"))
                    ribbonXML = m_resManager.GetParsedString("Microsoft_Outlook_Mail_Compose_16");
                else
                    ribbonXML = m_resManager.GetParsedString("Microsoft_Outlook_Mail_Compose");
                }

                // Read-only views share the Mail_Read resources. These IDs do not overlap with the
                // compose list, so at most one block assigns ribbonXML.
                if (ribbonID == "Microsoft.Outlook.Mail.Read" ||
                ribbonID == "Microsoft.Outlook.MeetingRequest.Read" ||
                ribbonID == "Microsoft.Outlook.Response.Read" ||
                ribbonID == "Microsoft.Outlook.RSS" ||
                ribbonID == "Microsoft.Outlook.Report" ||
                ribbonID == "Microsoft.Outlook.Sharing.Read" ||
                ribbonID == "Microsoft.Outlook.Post.Read")
            {
                if (m_application.Version.StartsWith("15.0"))
                    ribbonXML = m_resManager.GetParsedString("Microsoft_Outlook_Mail_Read_15");
                else if (m_application.Version.StartsWith("16.0"))
                    ribbonXML = m_resManager.GetParsedString("Microsoft_Outlook_Mail_Read_16");
                else
                    ribbonXML = m_resManager.GetParsedString("Microsoft_Outlook_Mail_Read");
                }
                return ribbonXML;
        }
        }

        protected override void OnPWInsertDocument(Microsoft.Office.Core.IRibbonControl control, ref bool cancelDefault)
        {
            using (ScopesLogger logger = new ScopesLogger()) {
                // The ribbon context is cast to an Inspector, so the button only works from an
                // item window. The cast throws if the context is some other object.
                Microsoft.Office.Interop.Outlook.Inspector inspector = (Microsoft.Office.Interop.Outlook.Inspector)control.Context;
            if (null == inspector) return;

            OutlookItemWrapper itemWrapper = new OutlookItemWrapper(inspector);
            Microsoft.Office.Interop.Outlook.Attachments attachments = itemWrapper.GetAttachments();
            // Items without an Attachments collection make the click a no-op.
            if (null != attachments)
                DoInsertAttachment(attachments);
        }
        }

        /// <summary>
        /// Always reports that an object can be inserted.
        /// </summary>
        protected override bool IsPossibleToInsertObject()
        {
            return true;
        }

        // dispatches the PW Ribbon button clicks
        public override void PWButtonClicked(Microsoft.Office.Core.IRibbonControl control)
        {
            using (ScopesLogger logger = new ScopesLogger()) {
            // The base class handles its own buttons first. The switch then handles the
            // Outlook-specific IDs, and unknown IDs fall through doing nothing.
            base.PWButtonClicked(control);

            bool cancelDefault;
            switch (control.Id)
            {
                case "AttachmentsSaveToPW":
					// The flag is initialized because it is passed by ref. It is not read
					// afterwards.
					cancelDefault = false;
					OnPWSaveAttachments(control, ref cancelDefault);
                    break;
                case "AttachFileFromPW":
                    cancelDefault = false;
                    OnPWInsertDocument(control, ref cancelDefault);
                    break;
                case "MailItemSaveToPW":
                    OnPWSaveMailItem(control);
                    break;
				case "InsertPWMoniker":
					OnInsertPWMoniker(control);
					break;
                    }

            return;
        }
        }

         protected override void UpdateRibbonCtls()
        {
            using (ScopesLogger logger = new ScopesLogger())
        {
            // Without a ribbon UI there is nothing to refresh.
            IRibbonUI ribbonUI = m_parent.GetRibbonUI();
            if (null == ribbonUI) return;

            // Invalidating makes Office query PWButtonEnabled for this button again, so it follows
            // the attachments of the item now active.
            ribbonUI.InvalidateControl("AttachmentsSaveToPW");
        }
        }

        // returns false if PW Ribbon tab buttons are disabled
        // otehrwise returns true even before mail/contact/etc. being saved
        public override bool PWButtonEnabled(Microsoft.Office.Core.IRibbonControl control)
        {
            using (ScopesLogger logger = new ScopesLogger()) {
            // If the base class enables the control, that answer wins. Otherwise the
            // Outlook-specific rules below decide, and unknown IDs end up false.
            if (base.PWButtonEnabled(control)) return true;

            switch (control.Id)
            {
                case "AttachmentsSaveToPW":
					// recognize presence of the attachments indicating a mail that can have/contain attachments
                        Microsoft.Office.Interop.Outlook.Inspector inspector = (Microsoft.Office.Interop.Outlook.Inspector)control.Context;
                    if (null == inspector) return false;

                OutlookItemWrapper itemWrapper = new OutlookItemWrapper(inspector);
                if (!itemWrapper.canHaveAttachments) return false;

                Microsoft.Office.Interop.Outlook.Attachments attachments = itemWrapper.GetAttachments();
                // Enabled only when the item actually has at least one attachment, not merely when
                // it could have one.
                if (null == attachments || 0 == attachments.Count) return false;

                // we are sure that the item supports attachments and has at least some
                return true;
                // Always enabled; OnPWSaveMailItem checks canSaveItem itself on click.
                case "MailItemSaveToPW":
                    return true;
                case "AttachFileFromPW":
					inspector = (Microsoft.Office.Interop.Outlook.Inspector)control.Context;
					if (null == inspector) return false;
					itemWrapper = new OutlookItemWrapper(inspector);
                // Inserting needs only an item type that can hold attachments; an empty item
                // qualifies.
                if (!itemWrapper.canHaveAttachments) return false;

                return true;
				case "InsertPWMoniker":
					// wrong ribbons are disabled by specifying context
					inspector = (Microsoft.Office.Interop.Outlook.Inspector)control.Context;
					if (null == inspector) return false;
					itemWrapper = new OutlookItemWrapper(inspector);
					// Needs the same capability check as AttachFileFromPW, although the link goes
					// into the Word editor instead of the attachments.
					if (!itemWrapper.canHaveAttachments) return false;
                return true;
                    }
                return false;
        }
        }

		// some of the base actions are not supported; the mail attachments may be saved to PW from Outlook Explorer window
		// or from active mail object
        protected void OnPWSaveAttachments(Microsoft.Office.Core.IRibbonControl control, ref bool cancelDefault)
        {
            using (ScopesLogger logger = new ScopesLogger()) {
            // Works only from an inspector context, and returns early for items with no or zero
            // attachments before any dialog is shown.
            Microsoft.Office.Interop.Outlook.Inspector inspector = (Microsoft.Office.Interop.Outlook.Inspector)control.Context;
            if (null == inspector) return;

            OutlookItemWrapper itemWrapper = new OutlookItemWrapper(inspector);
            Microsoft.Office.Interop.Outlook.Attachments attachments = itemWrapper.GetAttachments();
            if (null == attachments || 0 == attachments.Count) return;

            DoSaveAttachments(attachments);
        }
        }

        // eventHandler responsible for saving the mail item's attachments triggered by you the Save Attachments in PW explorer menu
        protected void OnPWSaveAttachmentsFromExplorer(Microsoft.Office.Interop.Outlook.ExplorerClass explorer)
        {
            using (ScopesLogger logger = new ScopesLogger()) {
            // Relies on the explorer wrapper constructor. When the selection is not exactly one
            // item, GetAttachments returns null and nothing happens.
            OutlookItemWrapper itemWrapper = new OutlookItemWrapper(explorer);
            Microsoft.Office.Interop.Outlook.Attachments attachments = itemWrapper.GetAttachments();
            if (null != attachments && 0 != attachments.Count)
                DoSaveAttachments(attachments);
        }
        }
        protected void OnPWSaveMailItem(Microsoft.Office.Core.IRibbonControl control)
        {
            using (ScopesLogger logger = new ScopesLogger()) {
            Microsoft.Office.Interop.Outlook.Inspector inspector = (Microsoft.Office.Interop.Outlook.Inspector)control.Context;
            if (null == inspector) return;

            OutlookItemWrapper itemWrapper = new OutlookItemWrapper(inspector);
            // Items excluded by canSaveItem are ignored. DoSaveItem's result is not used on this
            // ribbon path.
            if (!itemWrapper.canSaveItem) return; // cannot save such items (say, PostItems)

            DoSaveItem(itemWrapper);
        }
        }

		protected void OnInsertPWMoniker(Microsoft.Office.Core.IRibbonControl control)
        {
            using (ScopesLogger logger = new ScopesLogger()) {
            // Inserts a link to a chosen integrator document as a hyperlink at the cursor in the
            // inspector's Word editor.
            Microsoft.Office.Interop.Outlook.Inspector inspector = (Microsoft.Office.Interop.Outlook.Inspector)control.Context;
            if (null == inspector) return;

            // The Word document behind the item's body; the hyperlink is inserted into its current
            // selection.
            Microsoft.Office.Interop.Word.Document openedDocument = (Microsoft.Office.Interop.Word.Document)inspector.WordEditor;

			// select PW document using non-spawning document selection dialog
			String strDocId = "";
			// Passed by ref as the query to GetDocumentInfo and replaced by the selected
			// document's moniker.
			String egMoniker = "ODM_PW_MONIKER";
			String strTitle = m_resManager.GetLocalizedString("Insert URL dialog title");
            try {
			// The two dialog flags are combined by addition. strDocId receives the chosen
			// document's id.
			m_integrator.SelectDocumentDlg(ref strDocId, strTitle, EventsProcessor.ODMA_OPENDLG_NOOPENFROMDISK + EventsProcessor.ODMA_OPENDLG_READONLY);
			m_integrator.GetDocumentInfo(strDocId, OdmaDocumentInfoTypes.ODM_PW_ATTRIBVALUES, ref egMoniker);
            } catch (COMException exception)
            {
                ScopesLogger.WriteWarnException(exception, "Outlook12EventsProcessor.OnInsertPWMoniker, ComException on integrator.GetDocumentInfo");
                // A COM failure from either the selection or the lookup is logged as a warning,
                // and nothing is inserted.
                return;
            }
			// An empty moniker means no link text, so no hyperlink is added.
			if (0 == egMoniker.Length) return;

			RecordFeature("insert URL", "");
			
			// An empty string stands for each optional hyperlink argument, so only the address is
			// set.
			Object missing = "";

            // Create the hyperlink and insert the URL link
            object linkAddress = egMoniker;
			// Replaces the current selection range with a hyperlink whose address is the moniker.
			Microsoft.Office.Interop.Word.Hyperlink hlk = openedDocument.Application.Selection.Range.Hyperlinks.Add(
				openedDocument.Application.Selection.Range, ref linkAddress, ref missing, ref missing, ref missing, ref missing);
        }
        }

        // called when Save As is clicked in the Outlook explorer window
        protected void OnPWSaveItemFromExplorer(Microsoft.Office.Interop.Outlook.ExplorerClass explorer, ref bool cancelDefault)
        {
            using (ScopesLogger logger = new ScopesLogger()) {
            // Starts as false so that Outlook's default runs if anything below leaves it
            // untouched.
            cancelDefault = false;
            // The wrapper holds an item only when exactly one item is selected; otherwise
            // canSaveItem is false.
            OutlookItemWrapper itemWrapper = new OutlookItemWrapper(explorer);

            // cancel default save action
            cancelDefault = (null != itemWrapper && itemWrapper.canSaveItem) ?
                DoSaveItem(itemWrapper) : false;
				}
            }
    }
}
