/*
 * Connects Office's add-in lifecycle (IDTExtensibility2) and its ribbon callbacks to an
 * EventsProcessor. OnConnection reads the host version, creates the processor only for a supported
 * version, and throws after releasing its COM references otherwise. OnDisconnection releases the
 * processor again. Callbacks that use the processor check it for null first and give a neutral
 * answer without it. The new, open, save, save-as and close commands let Office's default run when
 * integration is switched off (DMSOFF or GeneralDMSOFF) or when the processor throws. Custom
 * ribbon controls are fanned out to the custom processors, and their answers are merged.
 */
using Extensibility;
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;
using System.Globalization;
using System.Reflection;
using System.Threading;
using System.Drawing;
using System.IO;
using System.Linq;

using System.Runtime.InteropServices.ComTypes;
using System.Windows.Forms;

namespace PWOfficeAddInImpl
{
    [ComVisibleAttribute(false)]
    public abstract class OfficeConnectorBase : IDTExtensibility2, IRibbonExtensibility
    {
        /// <summary>
        /// Office application object received in OnConnection. It is used for late-bound reads of
        /// Version and COMAddIns, and it is released and cleared when the connection fails.
        /// </summary>
        private object m_applicationObject = null;
        private object m_addInInstance = null;
        /// <summary>
        /// Set by OnLoad and cleared by OnDisconnection. GetRibbonUI returns null outside that
        /// span.
        /// </summary>
        private IRibbonUI m_Ribbon = null;
        /// <summary>
        /// Created in OnConnection for a supported version and dropped in OnDisconnection. While it
        /// is null, the callbacks below answer neutrally and leave Office's own behavior in place.
        /// </summary>
        private EventsProcessor m_eventProcessor = null;
        /// <summary>
        /// True only while OnActionAppSaveAsDoc runs ExecuteSaveAs. OnAppSaveAsDoc reads it to
        /// choose LocalDialogOnCancel.
        /// </summary>
        private bool m_InOnActionAppSaveAsDoc = false;

        // VERSION dependent part (begin)
        private const string titleBlockProgId = "BSIPWOfficeAttr.AttrConnect.1";
        public abstract string GetAddinProgId();
        /// <summary>
        /// OnConnection calls this with the host version after commas have been replaced by dots. A
        /// false result makes OnConnection throw "Office version not supported."
        /// </summary>
        public abstract bool IsSupportedOfficeVersion(string version);

        public IRibbonUI GetRibbonUI()
        {
            return m_Ribbon;
        }

        /// <summary>
        /// Reads SkipOpenAndSaveAsPlace for the processor's version; for Version "16" the key is
        /// HKEY_CURRENT_USER\Software\Microsoft\Office\16.0\Common\General. The property is true
        /// only when the value is the integer 0.
        /// </summary>
        public bool ShowBackstageOnOpenSaveAs
        {
            get
            {
                if (null != m_eventProcessor)
                {
                    object skip = Microsoft.Win32.Registry.GetValue(@"HKEY_CURRENT_USER\Software\Microsoft\Office\" + m_eventProcessor.Version + ".0\\Common\\General", "SkipOpenAndSaveAsPlace", 0);
                    // If the key is missing, GetValue returns null and the result is false. If the
                    // key exists but has no such value, the default 0 is returned, so the result
                    // is true.
                    if (skip is int)
                        return 0 == (int)skip;
                }
                return false;
            }
        }
        
        // VERSION dependent part (end)

        public void OnLoad(IRibbonUI ribbon)
        {
            using (new ScopesLogger())
            {
                // Stored for GetRibbonUI and passed to each custom processor. If no processor
                // exists yet, CustomProcessors is empty and no custom processor is notified.
                m_Ribbon = ribbon;
                foreach (PWOfficeAddIn.CustomEventsProcessorInt processor in CustomProcessors)
                    processor.SetRibbonUI(ribbon);
            }
        }

        /// <summary>
        /// Handles Office's new-document command. A cancelDefault set to true by the processor
        /// suppresses the built-in command, while every early exit and failure sets it to false so
        /// Office proceeds.
        /// </summary>
        public void OnAppNewDoc(IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                if (null != m_eventProcessor)
                {
                    // Integration switched off, by the user or globally, so Office handles the
                    // command itself.
                    if (m_eventProcessor.DMSOFF || m_eventProcessor.GeneralDMSOFF)
                    {
                        cancelDefault = false;
                        return;
                    }

                    try
                    {
                        m_eventProcessor.OnNewDocument(control, ref cancelDefault);
                    }
                    catch (System.Exception ex)
                    {
                        ScopesLogger.WriteErrorException(ex, "OfficeConnectorBase.OnAppNewDoc, Exception on eventProcessor.OnNewDocument");
                        // A failing integrated handler must not block the user, so Office's own
                        // command runs.
                        cancelDefault = false;
                    }
                }
            }
        }

        public void OnAppOpenDoc(IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                if (null != m_eventProcessor)
                {
                    if (m_eventProcessor.DMSOFF || m_eventProcessor.GeneralDMSOFF)
                    {
                        cancelDefault = false;
                        return;
                    }

                    // With the backstage open/save place shown on Office 15, the integrated open
                    // runs only when Ctrl alone is held. Any other modifier state, such as
                    // Ctrl+Shift, falls through to Office.
                    if (ShowBackstageOnOpenSaveAs && m_eventProcessor.Version == "15")
                    {
                        if (Control.ModifierKeys != Keys.Control)
                        {
                            cancelDefault = false;
                            return;
                        }
                    }

                    try
                    {
                        m_eventProcessor.OnDocumentOpen(control, ref cancelDefault);
                    }
                    catch (System.Exception ex)
                    {
                        ScopesLogger.WriteErrorException(ex, "OfficeConnectorBase.OnAppOpenDoc, Exception on eventProcessor.OnDocumentOpen");
                        cancelDefault = false;
                    }
                }
            }
        }

        /// <summary>
        /// Button action for an integrated open. Office hands in no cancel flag here, so the local
        /// cancelDefault is only a placeholder for the call and is discarded.
        /// </summary>
        public void OnActionAppOpenDoc(IRibbonControl control)
        {
            using (new ScopesLogger())
            {
                bool cancelDefault = false;
                if (m_eventProcessor != null && m_eventProcessor.CanExecuteIntegratedAction())
                {
                    // Called before OnDocumentOpen, so the open started next already sees the
                    // restriction.
                    m_eventProcessor.DenyOpenFromDiskButtonForNextOpen();
                    m_eventProcessor.OnDocumentOpen(control, ref cancelDefault);
                }
            }
        }

        public void OnActionAppSaveAsDoc(IRibbonControl control)
        {
            using (new ScopesLogger())
            {
                if (m_eventProcessor != null && m_eventProcessor.CanExecuteIntegratedAction())
                {
                    // The integrated Save As started from the button does not use the
                    // local-dialog-on-cancel behavior. OnAppSaveAsDoc keeps this choice through
                    // the flag set below.
                    m_eventProcessor.LocalDialogOnCancel = false;
                    try
                    {
                        // If OnAppSaveAsDoc is called while ExecuteSaveAs runs, it sees this flag
                        // and sets LocalDialogOnCancel to false.
                        m_InOnActionAppSaveAsDoc = true;
                        m_eventProcessor.ExecuteSaveAs();
                    }
                    finally
                    {
                        // Reset in finally, so an exception from ExecuteSaveAs cannot leave later
                        // Save As commands believing they run inside this action.
                        m_InOnActionAppSaveAsDoc = false;
                    }
                }
            }
        }

        /// <summary>
        /// Handles Office's save command. Either Office saves normally, or the default is denied
        /// and the save goes through the backstage or the integrated save.
        /// </summary>
        public void OnAppSaveDoc(IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                if (null != m_eventProcessor)
                {
                    if (m_eventProcessor.DMSOFF || m_eventProcessor.GeneralDMSOFF)
                    {
                        cancelDefault = false;
                        return;
                    }

                    try
                    {
                        if (!m_eventProcessor.UseIntegratedSaveAsInsteadSave)
                        {
                            // Integrated save is not required. The processor's document check is
                            // stored in CommandHandling_Enabled, and Office saves normally.
                            m_eventProcessor.CommandHandling_Enabled = m_eventProcessor.IsProjectWiseDocument();
                            // Exact type comparison, so a subclass of VisioEventsProcessor would
                            // not take this branch or the two similar ones below.
                            if (typeof(VisioEventsProcessor) == m_eventProcessor.GetType())
                                ((VisioEventsProcessor)m_eventProcessor).ResetSaveAsMode();
                            cancelDefault = false;
                        }
                        else
                        {
                            cancelDefault = true;   // default save must be denied; only integrated save is allowed
                            // If the VisioEventsProcessor reports IsSavePossible false, the
                            // default is allowed again and Office saves by itself.
                            if(typeof(VisioEventsProcessor) == m_eventProcessor.GetType() && !((VisioEventsProcessor)m_eventProcessor).IsSavePossible)
                            {
                                cancelDefault = false;
                                return;
                            }

                            if (ShowBackstageOnOpenSaveAs)
                            {   // show backstage on save or save as except for new unsaved documents;
                                // A true result means the backstage route took over, and Office
                                // gets cancelDefault as ShowBackstageSaveAs left it.
                                if (m_eventProcessor.ShowBackstageSaveAs(ref cancelDefault))
                                    return;
                            }

                            // A declined read-only confirmation returns with cancelDefault still
                            // true, so neither Office nor the integration saves.
                            if (typeof(VisioEventsProcessor) == m_eventProcessor.GetType() && !((VisioEventsProcessor)m_eventProcessor).ConfirmReadOnlyDocumentSave())
                                return;
                            
                            // True for Office's own save command, unlike the button-driven Save
                            // As, which sets it to false.
                            m_eventProcessor.LocalDialogOnCancel = true;
                            m_eventProcessor.OnDocumentSave(control, ref cancelDefault);
                        }
                    }
                    catch (System.Exception ex)
                    {
                        ScopesLogger.WriteErrorException(ex, "OfficeConnectorBase.OnAppSaveDoc, Exception on eventProcessor.OnDocumentSave");
                        cancelDefault = false;
                    }
                }
            }
        }

        public void OnAppSaveAsDoc(IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                if (null != m_eventProcessor)
                {
                    if (m_eventProcessor.DMSOFF || m_eventProcessor.GeneralDMSOFF)
                    {
                        cancelDefault = false;
                        return;
                    }

                    try
                    {
                        // False when reached from OnActionAppSaveAsDoc while its flag is set, and
                        // true for Office's own Save As command.
                        m_eventProcessor.LocalDialogOnCancel = !m_InOnActionAppSaveAsDoc;
                        // On Office 15 and 16, command handling is switched on before delegating,
                        // whatever the save path set earlier.
                        if (m_eventProcessor.Version == "15" || m_eventProcessor.Version == "16")
                            m_eventProcessor.CommandHandling_Enabled = true;
                        m_eventProcessor.OnDocumentSaveAs(control, ref cancelDefault);
                    }
                    catch (System.Exception ex)
                    {
                        ScopesLogger.WriteErrorException(ex, "OfficeConnectorBase.OnAppSaveAsDoc, Exception on eventProcessor.OnDocumentSaveAs");
                        cancelDefault = false;
                    }
                }
            }
        }

        public void OnAppDocumentProperties(IRibbonControl control, bool pressed, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                // Office's document properties command always runs normally.
                cancelDefault = false;
            }
        }

        public void OnAppPWButtonClicked(IRibbonControl control)
        {
            using (new ScopesLogger())
            {
                if (null != m_eventProcessor)
                {
                    try
                    {
                        m_eventProcessor.PWButtonClicked(control);
                    }
                    catch (System.Exception ex)
                    {
                        // Logged as a warning and passed on to the caller rather than swallowed,
                        // unlike the enabled-state query below.
                        ScopesLogger.WriteWarnException(ex, "OfficeConnectorBase.OnAppPWButtonClicked, rethrown Exception on eventProcessor.PWButtonClicked");
                        throw ex;
                    }
                }
            }
        }

        /// <summary>
        /// A missing processor or any exception from PWButtonEnabled gives false, so the button
        /// shows as disabled.
        /// </summary>
        public bool GetAppPWButtonEnabled(IRibbonControl control)
        {
            using (new ScopesLogger())
            {
                if (null != m_eventProcessor)
                {
                    try
                    {
                        return m_eventProcessor.PWButtonEnabled(control);
                    }
                    catch (System.Exception ex)
                    {
                        ScopesLogger.WriteErrorException(ex, "OfficeConnectorBase.GetAppPWButtonEnabled, rethrown Exception on eventProcessor.PWButtonEnabled");
                    }
                }
                return false;
            }
        }

        // the ribbon controls of the custom events processors (EventsProcessor.CustomProcessors): each control is one
        // processor's, which answers; the others leave it alone
        System.Collections.Generic.IEnumerable<PWOfficeAddIn.CustomEventsProcessorInt> CustomProcessors
        {
            // The empty array lets the merge methods below run before OnConnection and after
            // OnDisconnection without a null check.
            get { return null == m_eventProcessor ? new PWOfficeAddIn.CustomEventsProcessorInt[0] : m_eventProcessor.CustomProcessors; }
        }

        public void OnAppCustomButtonClicked(IRibbonControl control)
        {
            foreach (PWOfficeAddIn.CustomEventsProcessorInt processor in CustomProcessors)
                processor.OnRibbonButtonClick(control);
        }

        public int GetAppCustComboCount(IRibbonControl control)
        {
            // The largest count reported by any processor wins. For example, answers 0 and 3 give
            // 3, and with no processors the result is 0.
            return CustomProcessors.Select(p => p.GetRibbonComboCount(control)).DefaultIfEmpty(0).Max();
        }

        public int GetAppCustDropDownSelItemIdx(IRibbonControl control)
        {
            // The largest index wins, and -1 is returned when there are no processors. For
            // example, answers -1 and 2 give 2.
            return CustomProcessors.Select(p => p.GetRibbonComboSelItem(control)).DefaultIfEmpty(-1).Max();
        }

        public string GetAppCustComboItemText(IRibbonControl control, int index)
        {
            // Takes the first non-empty text in processor order, or an empty string when no
            // processor has one.
            return CustomProcessors.Select(p => p.GetRibbonComboItemText(control, index)).FirstOrDefault(t => !string.IsNullOrEmpty(t)) ?? "";
        }

        public void OnAppCustDropDownChange(IRibbonControl control, string text, int index)
        {
            foreach (PWOfficeAddIn.CustomEventsProcessorInt processor in CustomProcessors)
                processor.OnRibbonDropDownChange(control, text, index);
        }

        public bool GetAppCustomButtonEnabled(IRibbonControl control)
        {
            // Enabled when at least one processor says so. With no processors the result is false.
            return CustomProcessors.Any(p => p.GetRibbonButtonEnabled(control));
        }

        public string GetAppCustCtlSupertip(IRibbonControl control)
        {
            // Takes the first non-empty supertip in processor order, or an empty string.
            return CustomProcessors.Select(p => p.GetRibbonCtlSupertipText(control)).FirstOrDefault(t => !string.IsNullOrEmpty(t)) ?? "";
        }

        public void OnMRUItemClick(IRibbonControl control)
        {
            using (new ScopesLogger())
            {
                if (null == m_eventProcessor)
                    return;
                m_eventProcessor.OnMRUItemClick(control);
            }
        }

        public string GetMRUContent(IRibbonControl control)
        {
            using (new ScopesLogger())
            {
                if (null == m_eventProcessor)
                    return "";
                // The processor supplies the XML content for the MRU control. Without a processor,
                // the control gets an empty string.
                return m_eventProcessor.MRUContentXML(control);
            }
        }

        public Bitmap LoadImage(string imageName)
        {
            using (new ScopesLogger())
            {
                Assembly myAssembly = Assembly.GetExecutingAssembly();
                // The resource name is the fixed prefix plus the given name. For example,
                // "Logo.png" looks up "PWOfficeAddInImpl.Logo.png".
                Stream myStream = myAssembly.GetManifestResourceStream("PWOfficeAddInImpl." + imageName);
                return new Bitmap(myStream);
            }
        }

        public string GetCustomUI(string ribbonID)
        {
            using (new ScopesLogger())
            {
                if (null == m_eventProcessor)
                    return "";
                // each custom events processor adds its own controls to the ribbon
                string ribbonXml = m_eventProcessor.CustomRibbonUI(ribbonID);
                foreach (PWOfficeAddIn.CustomEventsProcessorInt processor in CustomProcessors)
                    ribbonXml = processor.GetCustomRibbonUI(ribbonID, ribbonXml);
                return ribbonXml;
            }
        }

        public bool GetGeneralPWEnabled(IRibbonControl control)
        {
            // Without a processor this reports disabled, matching GetGeneralDMSOFF reporting true.
            return (m_eventProcessor != null) ? !m_eventProcessor.GeneralDMSOFF : false;
        }

        public bool GetGeneralDMSOFF(IRibbonControl control)
        {
            return (m_eventProcessor != null) ? m_eventProcessor.GeneralDMSOFF : true;
        }

        public void OnConnection(object application, ext_ConnectMode connectMode, object addInInst, ref Array custom)
        {
            using (new ScopesLogger())
            {
                m_applicationObject = application;
                m_addInInstance = addInInst;
                System.Globalization.CultureInfo originalCulture = System.Threading.Thread.CurrentThread.CurrentCulture;
                // The Version property is read under en-US culture. The original culture is
                // restored right after, whether or not the read succeeded.
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-US");
                string version = string.Empty;
                try
                {
                    // Late-bound property read. A failure, including a null result, is logged and
                    // leaves version empty, which Office15Connector's check rejects.
                    version = m_applicationObject.GetType().InvokeMember("Version", BindingFlags.GetProperty, null, m_applicationObject, null).ToString();
                }
                catch (System.Exception ex)
                {
                    ScopesLogger.WriteErrorException(ex, "OfficeConnectorBase.OnConnection, failed to invoke Version from application object");
                }
                System.Threading.Thread.CurrentThread.CurrentCulture = originalCulture;
                // Replaces commas with dots, so "16,0" becomes "16.0" before the prefix check.
                version = version.Replace(",", ".");

                // Message used when the version is supported but CreateEventsProcessor returns
                // null. An unsupported version replaces it below.
                System.Exception raisingEx = new System.Exception("Error initializing PW Office Add-In.");

                if (IsSupportedOfficeVersion(version))
                    m_eventProcessor = EventsProcessor.CreateEventsProcessor(application, this, m_addInInstance);
                else
                    raisingEx = new System.Exception("Office version not supported.");

                if (null == m_eventProcessor)
                {
                    // Both COM references are released and cleared before throwing, so the failed
                    // connection keeps no Office objects.
                    Marshal.ReleaseComObject(m_applicationObject);
                    m_applicationObject = null;
                    Marshal.ReleaseComObject(m_addInInstance);
                    m_addInInstance = null;
                    throw raisingEx;
                }
            }
        }

        public void OnDisconnection(ext_DisconnectMode disconnectMode, ref Array custom)
        {
            using (new ScopesLogger())
            {
                if (null != m_eventProcessor)
                {
                    // The processor is released first, then every reference this connector holds
                    // is dropped. A later OnConnection starts from the same empty state.
                    m_eventProcessor.Release();
                    m_eventProcessor = null;
                    m_addInInstance = null;
                    m_applicationObject = null;
                    m_Ribbon = null;

                    // The collection runs only after the references above have been cleared, so
                    // the dropped wrappers become collectable during disconnect.
                    GC.Collect();
                }
            }
        }

        public void OnAddInsUpdate(ref Array custom)
        {
        }
        
        public void OnStartupComplete(ref Array custom)
        {
            using (new ScopesLogger())
            {
                if (null != m_eventProcessor)
                {
                    // Forwarded only when OnConnection produced a processor.
                    m_eventProcessor.OnAddInStartupComplete();
                }
            }
        }

        public void OnBeginShutdown(ref Array custom)
        {
            using (new ScopesLogger())
            {
                if (null != m_eventProcessor)
                {
                    // Shutdown notice reaches the processor only if it still exists.
                    m_eventProcessor.OnBeginShutdown();
                }
            }
        }

        /// <summary>
        /// Finds the add-in registered under titleBlockProgId among Office's COM add-ins and asks
        /// its exposed object, by late binding, to invalidate its ribbon controls. Every failure is
        /// logged and then ignored.
        /// </summary>
        public void UpdateTitleblockRibbon()
        {
            using (new ScopesLogger())
            {
                if (m_applicationObject == null)
                    return;
                System.Collections.IEnumerable coll = null;
                try
                {
                    coll = m_applicationObject.GetType().InvokeMember("COMAddIns", BindingFlags.GetProperty, null, m_applicationObject, null) as System.Collections.IEnumerable;
                }
                catch (System.Exception ex)
                {
                    ScopesLogger.WriteErrorException(ex, "OfficeConnectorBase.UpdateTitleblockRibbon, failed to invoke COMAddIns from application object");
                }
                if (coll == null)
                    return;
                // Every entry with a matching ProgId is handled. An entry whose Object is null is
                // skipped.
                foreach (Microsoft.Office.Core.COMAddIn info in coll)
                {
                    if (info.ProgId == titleBlockProgId)
                    {
                        object obj = info.Object;
                        try
                        {
                            if (null != obj)
                                obj.GetType().InvokeMember("InvalidateRibbonControls", BindingFlags.InvokeMethod, null, obj, null);
                        }
                        catch (System.Exception ex)
                        {
                            ScopesLogger.WriteErrorException(ex, "OfficeConnectorBase.UpdateTitleblockRibbon, failed to invoke InvalidateRibbonControls from attrConnect object");
                        }
                    }
                }
            }
        }

        public string GetIntegrationSwitchLabel(IRibbonControl control)
        {
            if (null == m_eventProcessor)
                return null;
            // Uses the non-short-circuit operator, so both flags are read. When either flag is set
            // the button offers to enable integration, otherwise to disable it.
            string labelKey = (m_eventProcessor.GeneralDMSOFF | m_eventProcessor.DMSOFF) ? "Enable integration button label" : "Disable integration button label";
            return m_eventProcessor.GetResourceManager().GetLocalizedString(labelKey);
        }

        public string GetIntegrationSwitchScreentip(IRibbonControl control)
        {
            if (null == m_eventProcessor)
                return null;
            string screentipKey = (m_eventProcessor.GeneralDMSOFF | m_eventProcessor.DMSOFF) ? "Enable integration button screentip" : "Disable integration button screentip";
            return m_eventProcessor.GetResourceManager().GetLocalizedString(screentipKey);
        }

        public string GetIntegrationSwitchSupertip(IRibbonControl control)
        {
            if (null == m_eventProcessor)
                return null;
            // An administrator switch-off takes precedence. Otherwise the tip appears only while a
            // document is open in the integration, and the result is empty in every other case.
            if (m_eventProcessor.GeneralDMSOFF)
                return m_eventProcessor.GetResourceManager().GetLocalizedString("Integration disabled by admin button supertip");
            else if (m_eventProcessor.IsAnyPWDocumentOpened())
                return m_eventProcessor.GetResourceManager().GetLocalizedString("Integration enabled with opened document button supertip");
            return "";
        }

        public bool OnGetVisible(IRibbonControl control)
        {
            // Without a processor the control stays hidden.
            if (null != m_eventProcessor)
                return m_eventProcessor.OnGetVisible(control);
            return false;
        }

        public string OnGetLabel(IRibbonControl control)
        {
            if (null != m_eventProcessor)
                return m_eventProcessor.OnGetLabel(control);
            return "";
        }

        public void OnActionHyperlink(IRibbonControl control)
        {
            using (new ScopesLogger())
            {
                // Runs only when the processor allows an integrated action at this moment.
                if (m_eventProcessor != null && m_eventProcessor.CanExecuteIntegratedAction())
                    m_eventProcessor.OnActionHyperlink(control);
            }
        }

        public void OnBackStageShow(object contextObject)
        {
            using (new ScopesLogger())
            {
                // Backstage show and hide are forwarded unchanged, and ignored when no processor
                // exists.
                if (null != m_eventProcessor)
                    m_eventProcessor.OnBackStageShow(contextObject);
            }
        }

        public void OnBackstageHide(object contextObject)
        {
            using (new ScopesLogger())
            {
                if (null != m_eventProcessor)
                    m_eventProcessor.OnBackstageHide(contextObject);
            }
        }

        /// <summary>
        /// Handles Office's close command with the same switch-off and failure rules as the other
        /// document commands.
        /// </summary>
        public void OnAppCloseDoc(IRibbonControl control, ref bool cancelDefault)
        {
            using (new ScopesLogger())
            {
                if (null != m_eventProcessor)
                {
                    if (m_eventProcessor.DMSOFF || m_eventProcessor.GeneralDMSOFF)
                    {
                        cancelDefault = false;
                        return;
                    }

                    try
                    {
                        m_eventProcessor.OnDocumentClose(control, ref cancelDefault);
                    }
                    catch (System.Exception ex)
                    {
                        ScopesLogger.WriteErrorException(ex, "OfficeConnectorBase.OnAppCloseDoc, Exception on eventProcessor.OnDocumentClose");
                        cancelDefault = false;
                    }
                }
            }
        }

        public Image GetPWImage(IRibbonControl control)
        {
            if (null == m_eventProcessor)
                return null;
            // Maps the four known control ids to their icon resources. Any other id gets the
            // general icon at the end.
            if (control.Id.Equals("PWDocumentProperties"))
                return (Image)m_eventProcessor.GetResourceManager().GetObject("Integration_DocProps_Icon");
            else if (control.Id.Equals("PWIntegrationSwitch"))
                return (Image)m_eventProcessor.GetResourceManager().GetObject("Integration_Switch_Icon");
            else if (control.Id.Equals("InsertPictureFromPW"))
                return (Image)m_eventProcessor.GetResourceManager().GetObject("Integration_Picture_Icon");
            else if (control.Id.Equals("InsertObjectFromPW"))
                return (Image)m_eventProcessor.GetResourceManager().GetObject("Integration_Objects_Icon");
            return (Image)m_eventProcessor.GetResourceManager().GetObject("ProjectWise_Icon");
        }
    }
}
